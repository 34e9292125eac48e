' Sets zone and source names and descriptions, toggles device feature flags, and queues reset,
' import, maintenance and firmware-update commands for the NEO240EN, returning result Collections
' mostly built by NEO_EXIT. Most setters branch on Online: offline calls only edit the neo_off
' copy, while online calls first check Connected and the emergency state. For zone and source
' extra info on firmware 124 or later, the new text is written into neo.zm and the whole
' zone-manager extra-info file is re-encoded under ZMExtraInfoControl.semaphore and flagged as
' changed. Older firmware instead gets one command packet per item through the _OldWay functions.
' Commands are queued with add_Set_Command_NEO240EN, except remote maintenance, which is sent
' straight through sckUnicast.
Partial Public Class NEO240EN


#Region "Internal variables..."

    '---------------------------------------------------------------------- 
    ' Tipos globales
    '---------------------------------------------------------------------- 

    '*** Network Objects


    '---------------------------------------------------------------------- 
    ' Variables globales para almacenar toda la configuración del NEO240EN 
    '---------------------------------------------------------------------- 
    ' -- Arrays de identificación ------------------------------------ 



#Region "NEO240EN internal conversion..."

#End Region


#End Region

#Region "Python interface"
    ''' <summary>
    ''' zoneId is 1-based, so zone 1 maps to zones(0), and 0 or anything above zones.Length gives
    ''' ERROR_ITEM_DOESNT_EXIST.
    ''' </summary>
    Public Function foSetZoneExtraInfo(ByVal zoneId As UInt16, ByVal name As String, ByVal desc As String) As Collection
        On Error GoTo ERR_FUNCTION
 
        If ConnectedFromSime Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_FROM_SIME)
        End If



        ' Static, so the flag is shared by all calls on this instance; a call arriving while it is
        ' True returns ERROR_SYSTEM_BUSY, and every exit after it is set, the error handler
        ' included, clears it again.
        Static busy As Boolean = False
        Dim zmExtraInfoControlLocked As Boolean = False

        ' Range checks use the working object from foGetWorkingNeoObject, while the online write
        ' further down targets neo directly.
        Dim neoTmp As sNEO240EN_NEO_CONFIG
        neoTmp = foGetWorkingNeoObject()

        If busy Then
            Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        End If

        ' Nothing becomes an empty string, so the Length checks and the encoding below never see
        ' Nothing; an empty name is accepted and stored.
        If name Is Nothing Then
            name = ""
        End If

        If desc Is Nothing Then
            desc = ""
        End If

        If name.Length > MAX_NAME_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NAME_TOO_LONG)
        End If

        If desc.Length > MAX_DESC_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG)
        End If

        If neoTmp.zm.zones Is Nothing Then
            Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
        End If

        If zoneId < 1 Or zoneId > neoTmp.zm.zones.Length Then
            Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
        End If

        ' Offline, only neo_off changes: no semaphore, file or device command is involved, and the
        ' connection and emergency checks below are skipped.
        If Not Online Then
            neo_off.zm.zones(zoneId - 1).name = name
            neo_off.zm.zones(zoneId - 1).desc = desc
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If

        ' While emergency index 0 is active the change is refused unless EnableAllActionsInEMG is
        ' set; the other setters in this class use the same test.
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If

        ' Firmware below 124 takes the per-item command path; busy has not been set yet at this
        ' point.
        If neo.deviceInfo.etxFwVer < 124 Then
            busy = False
            Return foSetZoneExtraInfo_OldWay(zoneId, name, desc, False)
        End If

        ' busy is set before blocking on the semaphore, so a second caller gets ERROR_SYSTEM_BUSY
        ' instead of queuing behind it, while the semaphore keeps an extra-info import from
        ' rewriting the same data.
        busy = True

        'Bloqueo de recursos de la particion de comunicaciones para evitar 
        'sobreescritura de esta por ejemplo por una llamada de la funcion de 
        'importar la configuracion de GMInfo
        ZMExtraInfoControl.semaphore.WaitOne()
        ' zmExtraInfoControlLocked is True only while the semaphore is held, so the error
        ' handler releases it at most once.
        zmExtraInfoControlLocked = True

        ' A transfer already running with IMPORT_ZM_EXTRA_INFO is aborted, since the file it
        ' carries is about to be re-encoded with the new text.
        If th.sending And th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then
            foUdpFileAbortTransfers_Local()
        End If


        ' Only this zone's fields change, but foEncodeZoneManagerExtraInfo is handed the whole
        ' neo.zm and writes it to ZMExtraInfoControl.fileName.
        neo.zm.zones(zoneId - 1).name = name
        neo.zm.zones(zoneId - 1).desc = desc
        foEncodeZoneManagerExtraInfo(neo.zm, ZMExtraInfoControl.fileName)

        ' Nothing is sent from here; while the semaphore is still held, the control record is
        ' reset to not-sending and no error, then marked with changes2send and the time of the
        ' change.
        ZMExtraInfoControl.sending = False
        ZMExtraInfoControl.sendError = False
        ZMExtraInfoControl.sendError = False
        ZMExtraInfoControl.changes2send = True
        ZMExtraInfoControl.lastChangeTimestamp = DateTime.Now

        ZMExtraInfoControl.semaphore.Release()
        zmExtraInfoControlLocked = False

        busy = False

        Return NEO_EXIT(NEO_RESULT.OK)
' Any runtime error above lands here; the semaphore is released only when zmExtraInfoControlLocked
' shows it is held, so an error before WaitOne or after Release cannot release it twice, and busy
' is cleared so later calls are not locked out.
ERR_FUNCTION:
        If (zmExtraInfoControlLocked) Then
            ZMExtraInfoControl.semaphore.Release()
        End If

        busy = False
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function
    ''' <summary>
    ''' With On Error Resume Next, a failing statement is skipped and execution carries on to the
    ''' next one; the offline branch writes neo_off without a zone range check of its own.
    ''' </summary>
    Private Function foSetZoneExtraInfo_OldWay(ByVal zoneId As Byte, ByVal name As String, ByVal desc As String, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next

        If ConnectedFromSime Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_FROM_SIME)
        End If

        ' Connection and emergency checks apply only online; offline edits skip them.
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        If name Is Nothing Then
            name = ""
        End If

        If desc Is Nothing Then
            desc = ""
        End If

        If name.Length > MAX_NAME_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NAME_TOO_LONG)
        End If

        If desc.Length > MAX_DESC_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG)
        End If

        If Not Online Then
            neo_off.zm.zones(zoneId - 1).name = name
            neo_off.zm.zones(zoneId - 1).desc = desc
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' The payload starts with the zone number as 2 bytes; BitConverter gives host order, which
        ' on a little-endian host the reverse turns into big-endian, e.g. zone 3 becomes {0, 3}.
        Dim item As Byte() = BitConverter.GetBytes(CShort(zoneId))
        Array.Reverse(item)

        Dim nameBytes As Byte() = Text.Encoding.ASCII.GetBytes(name)
        Dim descBytes As Byte() = Text.Encoding.ASCII.GetBytes(desc)

        ' Each ReDim adds one byte, which the next lines set to 0, giving NUL-terminated ASCII
        ' strings; "Hall" becomes 5 bytes ending in 0, and non-ASCII characters come out as '?'
        ' from the ASCII encoder.
        ReDim Preserve nameBytes(nameBytes.Length)
        ReDim Preserve descBytes(descBytes.Length)
        nameBytes(nameBytes.Length - 1) = 0
        descBytes(descBytes.Length - 1) = 0

        ' Upper bound n+d+1 gives n+d+2 bytes: 2 zone bytes, then name, then description; "Hall"
        ' with an empty description gives 2+5+1 = 8 bytes.
        ReDim Preserve item(nameBytes.Length + descBytes.Length + 1)

        Array.Copy(nameBytes, 0, item, 2, nameBytes.Length)
        Array.Copy(descBytes, 0, item, 2 + nameBytes.Length, descBytes.Length)

        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZONE_EXTRA_INFO, UDP_SET, item)
        add_Set_Command_NEO240EN(cmdPck, 2)

        item = Nothing
        nameBytes = Nothing
        descBytes = Nothing
        cmdPck = Nothing

        ' By default the command is only queued and OK returned; with waitDataOnDate, OK requires
        ' Wait_Data_On_Date to return True, otherwise the result is ERROR_TIMEOUT.
        If Not waitDataOnDate Then
            Return NEO_EXIT(NEO_RESULT.OK)
        Else
            If (Wait_Data_On_Date()) Then

                Return NEO_EXIT(NEO_RESULT.OK)
            End If
        End If

        Return NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
    End Function

    ''' <summary>
    ''' Same flow as foSetZoneExtraInfo, except the source lives either in zm.sources or in
    ''' zm.sources_cn, chosen by comparing sourceId with ZONE_MANAGER_FIRST_SOURCE_COBRANET.
    ''' </summary>
    Public Function foSetSourceExtraInfo(ByVal sourceId As Byte, ByVal name As String, ByVal desc As String) As Collection
        On Error GoTo ERR_FUNCTION

        If ConnectedFromSime Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_FROM_SIME)
        End If

        Static busy As Boolean = False
        Dim zmExtraInfoControlLocked As Boolean = False

        Dim neoTmp As sNEO240EN_NEO_CONFIG
        neoTmp = foGetWorkingNeoObject()
        Dim sourceIndex As UInt16 = 0
        Dim isCobranetSource As Boolean = False

        If busy Then
            Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        End If

        If name Is Nothing Then
            name = ""
        End If

        If desc Is Nothing Then
            desc = ""
        End If

        If name.Length > MAX_NAME_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NAME_TOO_LONG)
        End If

        If desc.Length > MAX_DESC_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG)
        End If

        ' Id 0 is refused before either branch, so the index arithmetic below never goes negative.
        If sourceId < 1 Then
            Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
        End If

        ' Cobranet ids run from ZONE_MANAGER_FIRST_SOURCE_COBRANET up to 64 and map to sources_cn
        ' from index 0; the first Cobranet id is index 0, the next is index 1.
        isCobranetSource = sourceId >= ZONE_MANAGER_FIRST_SOURCE_COBRANET
        If isCobranetSource Then
            If neoTmp.zm.sources_cn Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            If sourceId > 64 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            sourceIndex = sourceId - ZONE_MANAGER_FIRST_SOURCE_COBRANET

            If neoTmp.zm.sources_cn.Length <= sourceIndex Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            ' The slot must also hold the same id, so a sources_cn array whose entries are not in
            ' id order rejects ids it does not hold at the computed index.
            If neoTmp.zm.sources_cn(sourceIndex).id <> sourceId Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

        Else
            If neoTmp.zm.sources Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            ' Local sources are 1-based: id 1 is sources(0), and ids above sources.Length are
            ' refused.
            If sourceId > neoTmp.zm.sources.Length Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            sourceIndex = sourceId - 1
        End If

        ' Offline, the branch chosen above decides which neo_off array receives the text.
        If Not Online Then
            If isCobranetSource Then
                neo_off.zm.sources_cn(sourceIndex).name = name
                neo_off.zm.sources_cn(sourceIndex).desc = desc
            Else
                neo_off.zm.sources(sourceIndex).name = name
                neo_off.zm.sources(sourceIndex).desc = desc
            End If


            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If

        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If

        ' Same firmware split as for zones: below 124 the per-item command path is used.
        If neo.deviceInfo.etxFwVer < 124 Then
            busy = False
            Return foSetSourceExtraInfo_OldWay(sourceId, name, desc, False)
        End If

        busy = True

        'Bloqueo de recursos de la particion de comunicaciones para evitar 
        'sobreescritura de esta por ejemplo por una llamada de la funcion de 
        'importar la configuracion de GMInfo
        ZMExtraInfoControl.semaphore.WaitOne()
        zmExtraInfoControlLocked = True


        If th.sending And th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then
            foUdpFileAbortTransfers_Local()
        End If

        If isCobranetSource Then
            neo.zm.sources_cn(sourceIndex).name = name
            neo.zm.sources_cn(sourceIndex).desc = desc
        Else
            neo.zm.sources(sourceIndex).name = name
            neo.zm.sources(sourceIndex).desc = desc
        End If
        ' As with zones, the full neo.zm is re-encoded into the shared file while the semaphore is
        ' held.
        foEncodeZoneManagerExtraInfo(neo.zm, ZMExtraInfoControl.fileName)


        ZMExtraInfoControl.sending = False
        ZMExtraInfoControl.sendError = False
        ZMExtraInfoControl.sendError = False
        ZMExtraInfoControl.changes2send = True
        ZMExtraInfoControl.lastChangeTimestamp = DateTime.Now


        ZMExtraInfoControl.semaphore.Release()
        zmExtraInfoControlLocked = False

        busy = False

        Return NEO_EXIT(NEO_RESULT.OK)
ERR_FUNCTION:
        If (zmExtraInfoControlLocked) Then
            ZMExtraInfoControl.semaphore.Release()
        End If

        busy = False
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function
    ''' <summary>
    ''' Range checks come first here; Cobranet ids additionally need firmware FW_1_20 or later when
    ''' online, refused with ERROR_UNSUPPORTED_VOLUME_FOR_THIS_FW_VER.
    ''' </summary>
    Private Function foSetSourceExtraInfo_OldWay(ByVal sourceId As Byte, ByVal name As String, ByVal desc As String, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next


        If ConnectedFromSime Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_FROM_SIME)
        End If

        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If

        End If

        Dim neoTmp As sNEO240EN_NEO_CONFIG
        neoTmp = foGetWorkingNeoObject()
        If sourceId < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then
            If neoTmp.zm.sources Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            If (sourceId < 1 Or sourceId > neoTmp.zm.sources.Length) Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        Else
            If Online And neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPPORTED_VOLUME_FOR_THIS_FW_VER)
            End If

            If neoTmp.zm.sources_cn Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If

            ' Valid Cobranet ids run from the first Cobranet id to first + sources_cn.Length - 1;
            ' this path checks neither the stored id nor the limit of 64.
            If (sourceId >= ZONE_MANAGER_FIRST_SOURCE_COBRANET + neoTmp.zm.sources_cn.Length) Then
                Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
            End If
        End If

        If name Is Nothing Then
            name = ""
        End If

        If desc Is Nothing Then
            desc = ""
        End If

        If name.Length > MAX_NAME_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NAME_TOO_LONG)
        End If

        If desc.Length > MAX_DESC_LEN Then
            Return NEO_EXIT(NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG)
        End If

        If Not Online Then
            If sourceId < ZONE_MANAGER_FIRST_SOURCE_COBRANET Then
                neo_off.zm.sources(sourceId - 1).name = name
                neo_off.zm.sources(sourceId - 1).desc = desc
            Else
                neo_off.zm.sources_cn(sourceId - ZONE_MANAGER_FIRST_SOURCE_COBRANET).name = name
                neo_off.zm.sources_cn(sourceId - ZONE_MANAGER_FIRST_SOURCE_COBRANET).desc = desc
            End If

            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' The payload begins with the source id as a single byte, followed by the NUL-terminated
        ' name and description.
        Dim item(0) As Byte
        item(0) = sourceId

        Dim nameBytes As Byte() = Text.Encoding.ASCII.GetBytes(name)
        Dim descBytes As Byte() = Text.Encoding.ASCII.GetBytes(desc)

        ReDim Preserve nameBytes(nameBytes.Length)
        ReDim Preserve descBytes(descBytes.Length)
        nameBytes(nameBytes.Length - 1) = 0
        descBytes(descBytes.Length - 1) = 0


        ' Upper bound n+d gives n+d+1 bytes: id, name, description; name "Amp" and description
        ' "Hall" give 1+4+5 = 10 bytes.
        ReDim Preserve item(nameBytes.Length + descBytes.Length)

        Array.Copy(nameBytes, 0, item, 1, nameBytes.Length)
        Array.Copy(descBytes, 0, item, 1 + nameBytes.Length, descBytes.Length)

        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_SOURCE_EXTRA_INFO, UDP_SET, item)
        add_Set_Command_NEO240EN(cmdPck, 1)

        item = Nothing
        nameBytes = Nothing
        descBytes = Nothing
        cmdPck = Nothing

        If Not waitDataOnDate Then
            Return NEO_EXIT(NEO_RESULT.OK)
        Else
            If (Wait_Data_On_Date()) Then

                Return NEO_EXIT(NEO_RESULT.OK)
            End If
        End If

        Return NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
    End Function

    ''' <summary>
    ''' Queues a RESET command with no payload; only the emergency state is checked, not Online or
    ''' Connected, and the result Collection holding "state" = 1 is built here instead of through
    ''' NEO_EXIT.
    ''' </summary>
    Private Function foSetSoftwareReset() As Collection
        On Error Resume Next

 
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If

        Dim tmpCfg As New Collection
        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_RESET, UDP_SET, Nothing)
        add_Set_Command_NEO240EN(cmdPck, 0)
        cmdPck = Nothing

        tmpCfg.Add(1, "state")
        Return tmpCfg
    End Function

    ''' <summary>
    ''' Online, firmware below FW_1_21 is refused; offline the gate is skipped and foSetExtraFeature
    ''' stores the value in neo_off.deviceInfo.sysUnderSimeControl.
    ''' </summary>
    Private Function foSetSysUnderSimeControl(ByVal active As Boolean, Optional ByVal waitDataOnDate As Boolean = False) As Collection

        If Online Then
            If neo.deviceInfo.etxFwVer < FW_VER.FW_1_21 Then
                Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPORTED_OPERATION_IN_FW_VER)
            End If
        End If

        Return foSetExtraFeature(active, NEO_EXTRA_FEATURES_FLAGS.UNDER_SIME_CONTROL, waitDataOnDate)
    End Function


    ''' <summary>
    ''' Needs a live connection whatever Online says, then queues RESET_ETX with no payload;
    ''' foSetImportZMExtraInfo relies on it for firmware below 124.
    ''' </summary>
    Private Function foSetResetETX() As Collection
        On Error Resume Next
        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If

        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If

        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_RESET_ETX, UDP_SET, Nothing)
        add_Set_Command_NEO240EN(cmdPck, 0)
        cmdPck = Nothing

        Return NEO_EXIT(NEO_RESULT.OK)
    End Function


    ''' <summary>
    ''' Queues ZM_EXTRA_INFO_INIT with no connection, mode or emergency check and returns OK.
    ''' </summary>
    Private Function foSetZmExtraInfoInitRequest() As Collection
        On Error Resume Next
        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZM_EXTRA_INFO_INIT, UDP_SET, Nothing)
        add_Set_Command_NEO240EN(cmdPck, 0)
        cmdPck = Nothing
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Needs a connection and firmware FW_1_25 or later; the packet goes out directly on sckUnicast
    ''' instead of through the add_Set_Command_NEO240EN queue.
    ''' </summary>
    Private Function foSetRemoteMaintenance(ByVal enable As Boolean) As Collection
        On Error Resume Next

        If Not Connected Then
            Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        End If

        If (neo.deviceInfo.etxFwVer < FW_VER.FW_1_25) Then
            Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPORTED_OPERATION_IN_FW_VER)
        End If

        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        End If

        ' Static sequence byte: incremented before use and set to 0 on reaching &HFF, so
        ' successive requests carry 1, 2 … 254, 0, 1 … and never 255.
        Static acsirmProtDataNumber As Byte = 0
        acsirmProtDataNumber += 1
        If (acsirmProtDataNumber >= &HFF) Then
            acsirmProtDataNumber = 0
        End If

        ' Two-byte payload: enable converted by myCByte, then the sequence byte.
        Dim acsiData As Byte() = New Byte() {myCByte(enable), acsirmProtDataNumber}
        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_REMOTE_MAINTENANCE, UDP_SET, acsiData)
        sckUnicast.SendData(cmdPck)
        cmdPck = Nothing

        Return NEO_EXIT(NEO_RESULT.OK)
    End Function
    ''' <summary>
    ''' Wraps the one address in a single-element array and defers to the three-argument overload
    ''' with True; the array overload below does the same.
    ''' </summary>
    Private Function foSetAcsiFirmwareUpdate(ByVal addr As Byte, ByVal fwFileOrVer As String) As Collection
        Dim addrs As Byte()

        addrs = New Byte() {addr}
        Return foSetAcsiFirmwareUpdate(addrs, fwFileOrVer, True)
    End Function

    Private Function foSetAcsiFirmwareUpdate(ByVal addrs As Byte(), ByVal fwFileOrVer As String) As Collection
        Return foSetAcsiFirmwareUpdate(addrs, fwFileOrVer, True)
    End Function


    ''' <summary>
    ''' Forwards to the two-argument overload with False.
    ''' </summary>
    Private Function foImportZoneManagerExtraInfo(ByVal filename As String) As Collection


        Return foImportZoneManagerExtraInfo(filename, False)
    End Function


    ''' <summary>
    ''' Online, sends the enable flag and a 16-bit feature flag to the device; offline, sets the
    ''' matching neo_off.deviceInfo field.
    ''' </summary>
    Private Function foSetExtraFeature(ByVal enable As Boolean, ByVal flags As UInt16, Optional ByVal waitDataOnDate As Boolean = False) As Collection
        On Error Resume Next
        Dim acsiData As Byte()
        Dim flgTmp As Byte()
        If Online Then
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If

            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        ' flags must equal one listed value exactly; any other value, such as two flags ORed
        ' together, changes no field yet still returns OK. PA_MIC_in_VA_Enable,
        ' PA_SRC_in_VA_Enable and Disable_system_beep store Not enable, the rest store enable as
        ' passed.
        If Not Online Then
            Select Case flags
                Case NEO_EXTRA_FEATURES_FLAGS.DISABLE_PA_MIC_IN_VA
                    neo_off.deviceInfo.PA_MIC_in_VA_Enable = Not enable
                Case NEO_EXTRA_FEATURES_FLAGS.DISABLE_PA_SRC_IN_VA
                    neo_off.deviceInfo.PA_SRC_in_VA_Enable = Not enable
                Case NEO_EXTRA_FEATURES_FLAGS.DISABLE_PA_SRC_IN_BATT
                    neo_off.deviceInfo.PA_SRC_in_Batt_Enable = enable
                Case NEO_EXTRA_FEATURES_FLAGS.ENABLE_PTT_DING_DONG_IN_PA
                    neo_off.deviceInfo.Ptt_ding_dong_in_PA = enable
                Case NEO_EXTRA_FEATURES_FLAGS.ENABLE_PTT_DING_DONG_IN_VA
                    neo_off.deviceInfo.Ptt_ding_dong_in_VA = enable
                Case NEO_EXTRA_FEATURES_FLAGS.DISABLE_PTT_SUPERVISION
                    neo_off.deviceInfo.Ptt_supervision_disabled = enable
                Case NEO_EXTRA_FEATURES_FLAGS.DISABLE_SYSTEM_BEEP
                    neo_off.deviceInfo.Disable_system_beep = Not enable
                Case NEO_EXTRA_FEATURES_FLAGS.UNDER_SIME_CONTROL
                    neo_off.deviceInfo.sysUnderSimeControl = enable
                Case NEO_EXTRA_FEATURES_FLAGS.ENABLE_PORT_X_DATA_ON_EMG
                    neo_off.deviceInfo.enablePortXDataOnEMG = enable
                Case NEO_EXTRA_FEATURES_FLAGS.ENABLE_PORT_X_AUDIO_ON_EMG
                    neo_off.deviceInfo.enablePortXAudioOnEMG = enable
                Case NEO_EXTRA_FEATURES_FLAGS.DISABLE_CM2_SUPERVISION
                    neo_off.deviceInfo.disableCM2Supervision = enable
                Case NEO_EXTRA_FEATURES_FLAGS.ENABLE_EVENT_UDP_TRIGGER_ECHO
                    neo_off.deviceInfo.enableUDPTriggerEcho = enable
                Case NEO_EXTRA_FEATURES_FLAGS.ENABLE_OVERRIDE_WITH_PA_MICS
                    neo_off.deviceInfo.enableOverrideWithPAMics = enable
            End Select
            Return NEO_EXIT(NEO_RESULT.OK)
        End If

        ' New Byte(3) gives 4 bytes: byte 0 is enable, bytes 1–2 the flags in big-endian after the
        ' reverse on a little-endian host, byte 3 stays 0; flags &H0102 gives {enable, 1, 2, 0}.
        acsiData = New Byte(3) {}
        flgTmp = BitConverter.GetBytes(flags)
        Array.Reverse(flgTmp)
        acsiData(0) = myCByte(enable)
        Array.Copy(flgTmp, 0, acsiData, 1, 2)

        Dim cmdPck As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_EXTRA_FEATURE, UDP_SET, acsiData)
        add_Set_Command_NEO240EN(cmdPck, 0)
        cmdPck = Nothing


        If Not waitDataOnDate Then
            Return NEO_EXIT(NEO_RESULT.OK)
        Else
            If (Wait_Data_On_Date()) Then

                Return NEO_EXIT(NEO_RESULT.OK)
            End If
        End If

        Return NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
    End Function

    ''' <summary>
    ''' Under the semaphore, resets the names of all sources, Cobranet sources, outputs and zones in
    ''' neo.zm to the defaults for their ids, rewrites the extra-info file and then imports it;
    ''' descriptions are left as they are.
    ''' </summary>
    Private Function foSetZoneManagerFactoryExtraInfo() As Collection
        On Error GoTo ERR_FUNCTION

        Dim zmExtraInfoControlLocked As Boolean = False

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim z As Integer
        ZMExtraInfoControl.semaphore.WaitOne()
        zmExtraInfoControlLocked = True


        ' Each array may be Nothing, in which case its loop is skipped.
        If Not neo.zm.sources Is Nothing Then
            For i = 0 To neo.zm.sources.Length - 1
                neo.zm.sources(i).name = fsGetDefaultSourceName(neo.zm.sources(i).id)
            Next
        End If

        If Not neo.zm.sources_cn Is Nothing Then
            For j = 0 To neo.zm.sources_cn.Length - 1
                neo.zm.sources_cn(j).name = fsGetDefaultSourceName(neo.zm.sources_cn(j).id)
            Next
        End If

        If Not neo.zm.outputs Is Nothing Then
            For k = 0 To neo.zm.outputs.Length - 1
                neo.zm.outputs(k).name = fsGetDefaultOutputName(neo.zm.outputs(k).id)
            Next
        End If

        If Not neo.zm.zones Is Nothing Then
            For z = 0 To neo.zm.zones.Length - 1
                neo.zm.zones(z).name = fsGetDefaultZoneName(neo.zm.zones(z).id)
            Next
        End If

        If th.sending And th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then
            foUdpFileAbortTransfers_Local()
        End If

        ' The old file is removed before the encoder writes a fresh one.
        TryDeleteFile(ZMExtraInfoControl.fileName)

        foEncodeZoneManagerExtraInfo(neo.zm, ZMExtraInfoControl.fileName)
        ' Copies the device-side ZM_EXTRA_INFO data version into the DLL-side table, so both
        ' record the same version for this data.
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ZM_EXTRA_INFO) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ZM_EXTRA_INFO)

        ' The semaphore is released before the import call, so the import does not run while this
        ' function holds it; unlike the setters, changes2send is not set here.
        ZMExtraInfoControl.semaphore.Release()
        zmExtraInfoControlLocked = False

        foImportZoneManagerExtraInfo(ZMExtraInfoControl.fileName)
        Return NEO_EXIT(NEO_RESULT.OK)
ERR_FUNCTION:
        If (zmExtraInfoControlLocked) Then
            ZMExtraInfoControl.semaphore.Release()
        End If
        zmExtraInfoControlLocked = False
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function
    ''' <summary>
    ''' Only a Sime connection is refused here; Online, Connected and the emergency state are not
    ''' tested by this function itself.
    ''' </summary>
    Private Function foSetImportZMExtraInfo() As Collection
        On Error GoTo ERR_FUNCTION

        If ConnectedFromSime Then
            Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_FROM_SIME)
        End If

        ' Below firmware 124 the ETX is reset instead of importing; its result is discarded, so OK
        ' is returned even when foSetResetETX refuses. From 124 on, ZM_EXTRA_INFO_IMPORT_FILENAME
        ' is sent as ASCII bytes in a SET_ZM_IMPORT_EXTRA_INFO command.
        If neo.deviceInfo.etxFwVer < 124 Then
            foSetResetETX()
        Else
            Dim etxFile As Byte() = String2AsciiByteArray(ZM_EXTRA_INFO_IMPORT_FILENAME, 0)
            Dim cmd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZM_IMPORT_EXTRA_INFO, UDP_SET, etxFile)
            add_Set_Command_NEO240EN(cmd, 0)
        End If
        Return NEO_EXIT(NEO_RESULT.OK)
ERR_FUNCTION:
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function
#End Region 'ENDOF: "Python interface"

End Class
