' Keeps a local mirror of the device's settings in step with the device, one request at a time.
' Each ping reply fills NEO240EN_DATA_VERSION_IN_NEO with one version byte per data category, and
' procesa_Ping switches the updater timer to its fast period when a tracked category differs from
' the local copy in NEO240EN_DATA_VERSION_IN_DLL. On each tick, OnTimedEvent_tmrParamUpdater walks
' a fixed priority order and sends a get request for the first category that is out of date. The
' device's replies come back through procesa_NEO240EN_Command, which picks a parser by the 16-bit
' command id and raises change events. The same tick also uploads the zone-manager extra-info file
' after a quiet period, the vumeter timer queues vumeter reads, and procesa_Notify_Command retries
' failed firmware updates.
Imports System.Math, System.Buffer
Imports System.Threading
Imports NAudio
Imports NAudio.Wave
Imports System.Drawing
Imports NAudio.Dmo
Imports System.IO

Partial Public Class NEO240EN

#Region " INTERNAL EVENTS"

#End Region

#Region " PARAM CONTROL VARIABLEs"
    ''' <summary>
    ''' Each handler run stops this timer first and restarts it at the end, so vumeter ticks never
    ''' overlap.
    ''' </summary>
    Private tmrVumetersRead As System.Timers.Timer
    ''' <summary>
    ''' In the vumeter handler, a non-zero count stops vumeter polling while connected from Sime.
    ''' </summary>
    Private list_Set_Command_NEO240EN As Collection
    ''' <summary>
    ''' Indexed like the data-version arrays; procesa_Ping ignores version mismatches at any index
    ''' whose flag is False.
    ''' </summary>
    Private NEO240EN_DATA_VERSION_SYNC_ENABLE As Boolean()
    ''' <summary>
    ''' Compared with DateTime.Now by the param updater; once it is reached, the audio-record
    ''' subscription and its on-date flag are cleared.
    ''' </summary>
    Private NEO240EN_AUDIO_RECORD_SUBSCRIPTION_TIMEOUT As DateTime
#End Region

#Region "NEO240EN general protected information"
    ''' <summary>
    ''' The first param-updater tick after this moment turns EnableAllActionsInEMG off.
    ''' </summary>
    Private EnableAllActionsInEMG_Expiration As DateTime
    ''' <summary>
    ''' Limits zone-manager extra-info reads to one request every 5 seconds.
    ''' </summary>
    Private LastZMExtraInfoRequest As DateTime
#End Region

#Region "Firmware Update Control Structure"
    ''' <summary>
    ''' Holds working, retries, filename and sendfile, which procesa_Notify_Command uses to resend a
    ''' failed update; it is left out of serialization.
    ''' </summary>
    <NonSerialized()> Private firmware_update_control As stFIRMWARE_UPDATE_CONTROL
#End Region

#Region "Zone Manager Extra Info"
    ''' <summary>
    ''' Name of the file on the device that is read over the UDP file transfer to refresh
    ''' ZM_EXTRA_INFO.
    ''' </summary>
    Private Const ZM_EXTRA_INFO_FILENAME As String = "zminfo.txt"
    ''' <summary>
    ''' Its sending, sentOK, sendError and changes2send flags are read and reset under its
    ''' semaphore. lastChangeTimestamp drives the 3-second debounce before an upload.
    ''' </summary>
    Private ZMExtraInfoControl As stZM_EXTRA_INFO_CONTROL
#End Region

#Region "UDP File Transfer Parameters"
    ''' <summary>
    ''' The updater reads its sending, recieving and internalOpCode fields to decide whether a
    ''' zone-manager upload is still running and whether a new read can start.
    ''' </summary>
    Private th As sUDP_FILE_TRANSFER
#End Region

#Region "Timer Processing"
    ''' <summary>
    ''' Handles one updater tick: it runs the extra-info upload, checks the send gap, issues at most
    ''' one get request from the priority chain, then handles presets, Sime control and audio
    ''' records only if nothing was requested yet. indice_proceso decides the next timer period.
    ''' </summary>
    Private Sub OnTimedEvent_tmrParamUpdater(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Any runtime error jumps to salir, which releases the semaphore if this tick holds it and
        ' clears the reentrancy flag.
        On Error GoTo salir

        ' Keeps its value across calls. Interlocked.Exchange stores 1 and returns the old value,
        ' so a tick that fires while another is still running sees 1 and leaves at once.
        Static in_processing_param_timer_evento As Integer
        Dim proceso_procesable As Boolean
        Dim indice_proceso As Byte
        Dim presetIdx As Int32
        Dim adau_channel_number As Byte

        ' Counts the requests sent in this tick; zero at the end means every checked category is
        ' current.
        indice_proceso = 0
        ' True only while the semaphore is held, so the salir path releases it exactly once.
        proceso_procesable = False

        If Interlocked.Exchange(in_processing_param_timer_evento, 1) = 1 Then
            Exit Sub
        End If

        If EnableAllActionsInEMG Then
            If DateTime.Now() > EnableAllActionsInEMG_Expiration Then
                EnableAllActionsInEMG = False
            End If
        End If
        ' The extra-info upload runs only when not connected from Sime.
        If Not ConnectedFromSime Then

            ' An upload is in flight, so its outcome is checked under the semaphore.
            If ZMExtraInfoControl.sending Then
                ZMExtraInfoControl.semaphore.WaitOne()
                proceso_procesable = True
                ' On success the local file is deleted, all flags are reset and
                ' foSetImportZMExtraInfo is sent.
                If ZMExtraInfoControl.sentOK Then
                    If File.Exists(ZMExtraInfoControl.fileName) Then
                        File.Delete(ZMExtraInfoControl.fileName)
                    End If
                    ZMExtraInfoControl.sending = False
                    ZMExtraInfoControl.sentOK = False
                    ZMExtraInfoControl.sendError = False
                    ZMExtraInfoControl.changes2send = False
                    Me.foSetImportZMExtraInfo()
                ElseIf ZMExtraInfoControl.sendError Or Not th.sending Or th.internalOpCode <> FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then
                    ZMExtraInfoControl.sending = False
                    ZMExtraInfoControl.sentOK = False
                    ZMExtraInfoControl.sendError = False
                    ZMExtraInfoControl.changes2send = True
                End If
                ZMExtraInfoControl.semaphore.Release()
                ' Cleared right after Release so that salir does not release a second time.
                proceso_procesable = False
            Else
                ' Debounce: the upload starts only when no upload is running and more than 3 s
                ' have passed since the last change. With a change at 10.0 s and ticks at 12.0 s
                ' and 13.5 s, it starts at 13.5 s.
                If ZMExtraInfoControl.changes2send _
                And ZMExtraInfoControl.sending = False _
                And (System.DateTime.Now - ZMExtraInfoControl.lastChangeTimestamp).TotalSeconds > 3 Then
                    foImportZoneManagerExtraInfo(ZMExtraInfoControl.fileName, True)
                End If
            End If
        End If
        ' From Sime, updating needs at least 2000 ms since the last set command; otherwise 500 ms
        ' is enough. Either way the updater must be enabled, and leaving through salir also skips
        ' the subscription and on-date handling below.
        If ConnectedFromSime Then
            If Not ((System.DateTime.Now - NEO240EN_LAST_SET_COMMAND_SENT).TotalMilliseconds >= 2000 And NEO240EN_ENABLE_PARAM_UPDATER) Then
                GoTo salir
            Else
                GoTo param_updating
            End If
        Else
            If (System.DateTime.Now - NEO240EN_LAST_SET_COMMAND_SENT).TotalMilliseconds < 500 Or Not NEO240EN_ENABLE_PARAM_UPDATER Then
                GoTo salir
            End If
        End If

param_updating:

        ' Device info comes first because every later branch is gated on deviceInfo fields such as
        ' etxFwVer, master and extension.
        If Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.NEO_DEVICE_INFO) Then
            Me.foGetNeoDeviceInfo()
            indice_proceso = 1
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.SYSTEM_FLAGS) And Me.neo.deviceInfo.etxFwVer >= 118 Then
            Me.foGetSystemFlags()
            indice_proceso = 1
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.FLEXNET) And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 Then
            indice_proceso = 1
            Me.foGetFlexnetConfiguration(0)
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.EXTENSION_ZM) And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 And Me.neo.deviceInfo.extension Then
            indice_proceso = 1
            Me.foGetExtensionZoneManager()
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_SOURCES) And Me.neo.deviceInfo.master Then
            If Me.neo.zm.sources Is Nothing Then
                Me.foGetSourcesStatus(1)
            ElseIf Me.neo.zm.sources.Length = 0 Then
                Me.foGetSourcesStatus(1)
            Else
                indice_proceso = 0
                ' The UInt16 counter runs from 1 to Length, so idx - 1 is the array position.
                For idx As UInt16 = 1 To Me.neo.zm.sources.Length
                    If Me.neo.zm.sources(idx - 1).dataVer <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ZM_SOURCES) Then
                        Me.foGetSourcesStatus(idx)
                        indice_proceso += 1
                        Exit For
                    End If
                Next
                If indice_proceso = 0 Then Me.foGetSourcesStatus(1)
            End If
            ' Forced to 1 so this tick counts as busy whichever element was asked for.
            indice_proceso = 1
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_OUTPUTS) And Me.neo.deviceInfo.master Then
            If Me.neo.zm.outputs Is Nothing Then
                Me.foGetOutputsStatus(1)
            ElseIf Me.neo.zm.outputs.Length = 0 Then
                Me.foGetOutputsStatus(1)
            Else
                indice_proceso = 0
                For idx As UInt16 = 1 To Me.neo.zm.outputs.Length
                    If Me.neo.zm.outputs(idx - 1).dataVer <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ZM_OUTPUTS) Then
                        Me.foGetOutputsStatus(idx)
                        indice_proceso += 1
                        Exit For
                    End If
                Next
                If indice_proceso = 0 Then Me.foGetOutputsStatus(1)
            End If
            indice_proceso = 1
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.SOURCES_CN) And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_20 And Me.neo.deviceInfo.master Then
            indice_proceso = 1
            Me.foGetSourcesCNStatus()
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_ZONES) And Me.neo.deviceInfo.master Then
            If Me.neo.zm.zones Is Nothing Then
                Me.foGetZonesStatus(1)
            ElseIf Me.neo.zm.zones.Length = 0 Then
                Me.foGetZonesStatus(1)
            Else
                indice_proceso = 0
                For idx As UInt16 = 1 To Me.neo.zm.zones.Length
                    If Me.neo.zm.zones(idx - 1).dataVer <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ZM_ZONES) Then
                        Me.foGetZonesStatus(idx)
                        indice_proceso += 1
                        Exit For
                    End If
                Next
                If indice_proceso = 0 Then Me.foGetZonesStatus(1)
            End If
            indice_proceso = 1
        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_EXTRA_INFO) And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_20 And Me.neo.deviceInfo.master Then
            indice_proceso = 1
            If (System.DateTime.Now - Me.LastZMExtraInfoRequest).TotalSeconds >= 5 Then
                If Not th.sending And Not th.recieving Then
                    ' Removes any earlier local copy before a new read writes it.
                    TryDeleteFile(Path.Combine(Me.workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME))
                    Me.foUdpFileStartRead(ZM_EXTRA_INFO_FILENAME, 1, Me.workingPath, ZM_EXTRA_INFO_LOCAL_FILENAME, FILE_INTERNAL_OP_CODE.READ_ZM_EXTRA_INFO)
                    Me.LastZMExtraInfoRequest = DateTime.Now
                End If
            End If


        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.SOURCES_BROADCAST) And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_20 And Me.neo.deviceInfo.master Then
            indice_proceso = 1
            Me.foGetSourcesBroadcast()

        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.OUTPUTS_FOR_SIME) And Me.neo.deviceInfo.master Then
            indice_proceso = 1
            Me.foGetOutputsStatus(1)

        ElseIf Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.ETX_COMM) And Me.neo.deviceInfo.etxFwVer >= 124 Then
            indice_proceso = 1
            Me.foGetETXCommConfig()

        Else
            ' Generic pass over every version index in order. It stops after the first request,
            ' and AUDIO_RECORDS is left to the subscription block below.
            For param As Int32 = 0 To NEO240EN_DATA_VERSION_IN_DLL.Length - 1
                If indice_proceso > 0 Then
                    Exit For
                Else
                    If Not Me.CheckParamIsOnDate(param) Then
                        If param <> NEO_DATA_VERSIONS.AUDIO_RECORDS Then
                            indice_proceso += 1
                            ' Indexes 0-7 map to block 1, channel param + 1; indexes 8-15 map to
                            ' block 2, channel param - 7.
                            If param < 8 Then
                                adau_channel_number = param + 1
                                Me.foGetAdauChannelConfig(1, adau_channel_number)
                            ElseIf param < 16 Then
                                ' A block-2 channel above outputsCount is marked current without a
                                ' request. For example, param 10 gives channel 3, and with
                                ' outputsCount 2 it is skipped.
                                If Me.neo.deviceInfo.outputsCount < (param - 7) Then
                                    Me.NEO240EN_DATA_VERSION_IN_DLL(param) = Me.NEO240EN_DATA_VERSION_IN_NEO(param)
                                    indice_proceso -= 1
                                Else
                                    adau_channel_number = param - 7
                                    Me.foGetAdauChannelConfig(2, adau_channel_number)
                                End If
                            ElseIf param = NEO_DATA_VERSIONS.ADAU_OTHERS Then
                                Me.foGetAdauOtherConfig()
                            ElseIf param = NEO_DATA_VERSIONS.COBRANET_CONFIG Then
                                Me.foGetCobranetConfig()
                            ElseIf param = NEO_DATA_VERSIONS.GPC Then
                                Me.foGetGPCInfo()
                            ElseIf param = NEO_DATA_VERSIONS.LINE_SUPERVISION Then
                                Me.foGetLineSupervisionInfo()
                            ElseIf param = NEO_DATA_VERSIONS.EVENTS_STATUS Then
                                ' On an extension device this category is not requested: the
                                ' decrement undoes the increment so the loop moves on, and the
                                ' local version stays mismatched.
                                If Me.neo.deviceInfo.extension Then
                                    indice_proceso -= 1
                                Else
                                    Me.foGetEventsStatus()
                                End If

                            ElseIf param = NEO_DATA_VERSIONS.INSTALLED_PRESETS Then
                                If Me.neo.deviceInfo.extension Then
                                    indice_proceso -= 1
                                Else
                                    Me.foGetInstalledPresets(0)
                                End If
                            ElseIf param = NEO_DATA_VERSIONS.AMPLIF_AND_PWR_CONFIG Then
                                Me.foGetAmpSupervisionConfig()
                            ElseIf param = NEO_DATA_VERSIONS.ACSI_DEVICES Then
                                If Me.neo.deviceInfo.extension Then
                                    indice_proceso -= 1
                                Else
                                    Me.foGetAcsiDevices()
                                End If
                            ElseIf param = NEO_DATA_VERSIONS.ACSI_BUTTONS Then
                                If Me.neo.deviceInfo.extension Then
                                    indice_proceso -= 1
                                Else
                                    ' Each non-installed device visited before an installed one
                                    ' copies the device version into the local one. The first
                                    ' installed device triggers foGetAcsiButtonConfig(0) and
                                    ' counts as the request.
                                    If Me.neo.deviceInfo.etxFwVer >= 110 Then
                                        For Each dev In Me.neo.acsi.devices
                                            indice_proceso = 0
                                            If dev.installed Then
                                                Me.foGetAcsiButtonConfig(0)
                                                indice_proceso += 1
                                                Exit For
                                            End If
                                            If indice_proceso = 0 Then
                                                Me.NEO240EN_DATA_VERSION_IN_DLL(param) = Me.NEO240EN_DATA_VERSION_IN_NEO(param)
                                            End If
                                        Next
                                    Else
                                        ' On firmware below 110, stored button data is cleared and
                                        ' nothing is counted as requested.
                                        For Each acsiDev In Me.neo.acsi.devices
                                            acsiDev.mainBoard.btn = Nothing
                                            acsiDev.extBoard = Nothing
                                            indice_proceso = 0
                                        Next
                                    End If
                                End If

                            ElseIf param = NEO_DATA_VERSIONS.INSTALLED_TRIGGERS Then
                                ' These helpers return False when they sent nothing; the count is
                                ' reset so the loop checks the next category.
                                If Not Me.fAskMissingTriggersInfo() Then indice_proceso = 0

                            ElseIf param = NEO_DATA_VERSIONS.INSTALLED_CONDITIONS Then
                                If Not Me.fAskMissingConditionsInfo() Then indice_proceso = 0

                            ElseIf param = NEO_DATA_VERSIONS.INSTALLED_ACTIONS Then
                                If Not Me.fAskMissingActionsInfo() Then indice_proceso = 0

                            ElseIf param = NEO_DATA_VERSIONS.INSTALLED_EVENTS Then
                                If Not Me.fAskMissingEventsInfo() Then indice_proceso = 0

                            ElseIf param = NEO_DATA_VERSIONS.SERIAL_PORTS Then
                                Me.foGetSerialPortsConfig()
                            ElseIf param = NEO_DATA_VERSIONS.VCC_DEVICES Then
                                If Me.neo.deviceInfo.extension Then
                                    indice_proceso -= 1
                                Else
                                    Me.foGetVCCConfig()
                                End If

                            Else
                                indice_proceso = 0
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Only after everything else is current: requests the first preset whose dataVer differs
        ' from the device's INSTALLED_PRESETS version.
        If indice_proceso = 0 Then
            If Not Me.neo.presets Is Nothing Then
                If Me.neo.presets.Length > 0 Then
                    For presetIdx = 0 To Me.neo.presets.Length - 1
                        If Me.NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_PRESETS) <> Me.neo.presets(presetIdx).dataVer Then
                            indice_proceso += 1
                            Me.foGetInstalledPresets(presetIdx)
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        ' Runs on every tick that passes the send-gap check, whether or not a request was sent.
        EventManagerHandleSubscription()

        ' Once synced under Sime on firmware 1.21 or later, asks the device to enter Sime control;
        ' this counts as a request, so the timer stays fast.
        If ConnectedFromSime And indice_proceso = 0 And Me.neo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 And Not Me.neo.deviceInfo.sysUnderSimeControl Then
            Me.foSetSysUnderSimeControl(True, False)
            indice_proceso += 1
        End If


        ' On timeout both flags are cleared, but the rest of this block still runs in this tick.
        ' Because ON_DATE needs the subscription to be active, it stays False.
        If indice_proceso = 0 And NEO240EN_AUDIO_RECORD_SUBSCRIPTION_ACTIVE Then
            If (DateTime.Now >= NEO240EN_AUDIO_RECORD_SUBSCRIPTION_TIMEOUT) Then
                NEO240EN_AUDIO_RECORD_SUBSCRIPTION_ACTIVE = False
                NEO240EN_AUDIO_RECORD_ON_DATE = False
            End If

            ' A changed list version reloads the whole list first; otherwise the first record
            ' whose dataVer differs from the local list version is fetched by id.
            If Me.NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.AUDIO_RECORDS) <> Me.NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.AUDIO_RECORDS) Then
                Me.foGetAudioRecordList()
                indice_proceso += 1
                NEO240EN_AUDIO_RECORD_ON_DATE = False
            Else
                If Me.neo.audioRecords.Length > 0 Then
                    For Each recordInfo In Me.neo.audioRecords
                        If recordInfo.dataVer <> Me.NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.AUDIO_RECORDS) Then
                            Me.foGetAudioRecordInfo(recordInfo.id)
                            indice_proceso += 1
                            Exit For
                        End If
                    Next
                End If
                If indice_proceso = 0 And NEO240EN_AUDIO_RECORD_SUBSCRIPTION_ACTIVE Then NEO240EN_AUDIO_RECORD_ON_DATE = True
            End If

        End If

        ' Declaring data on date also needs more than two pings since the last set command.
        ' data_On_Date is raised only on the change from False to True, after which the slow
        ' period is used.
        If indice_proceso = 0 Then
            If Me.NEO240EN_PING_COUNT_SINCE_LAST_SET_CMD > 2 Then

                If Not Me.NEO240EN_DATA_ON_DATE Then
                    Me.NEO240EN_DATA_ON_DATE = True
                    RaiseEvent data_On_Date()
                End If

                Me.tmrParamUpdater.Interval = TIMER_PERIOD_NORMAL

                If Me.neo.deviceInfo.master Then
                    ' On a master, EXTENSION_ZM changes stop being tracked once everything is
                    ' synced.
                    Me.SetParameterSyncEnable(NEO_DATA_VERSIONS.EXTENSION_ZM, False)
                End If

            End If
        Else
            ' Pending work keeps the fast period and withdraws the on-date state.
            Me.NEO240EN_DATA_ON_DATE = False
            Me.tmrParamUpdater.Interval = TIMER_PERIOD_FAST
        End If
' Both the normal path and every error path pass through here.
salir:
        If proceso_procesable Then ZMExtraInfoControl.semaphore.Release()
        in_processing_param_timer_evento = 0
        Exit Sub
    End Sub

    ''' <summary>
    ''' Queues one vumeter read per tick. fin restarts the timer on every path, including errors and
    ''' a missing connection.
    ''' </summary>
    Private Sub OnTimedEvent_tmrVumetersRead()
        On Error GoTo fin
        Dim comando() As Byte
        Dim nro_modulo As UInt16

        Me.tmrVumetersRead.Stop()
        nro_modulo = NEO240EN_COMMAND_GET_VUMETERS
        If Not Me.NEO240EN_CONECTADO Then GoTo fin
        With Me.NeoConfig
            ' An extension device sets local mode on the field itself, so the setting stays after
            ' this tick.
            If .deviceInfo.extension Then Me.vumeters_read_mode_local = True
            If Me.vumeters_read_mode_local Then nro_modulo = NEO240EN_COMMAND_GET_VUMETERS Else nro_modulo = NEO240EN_COMMAND_GET_ZM_VUMETERS
            ' From Sime, polling is skipped while set commands are queued or any category is
            ' stale, and otherwise always uses the zone-manager vumeter command.
            If ConnectedFromSime And (Me.list_Set_Command_NEO240EN.Count > 0 Or Not Me.CheckParamIsOnDate(NEO_DATA_VERSIONS.ALL)) Then GoTo fin
            If ConnectedFromSime Then nro_modulo = NEO240EN_COMMAND_GET_ZM_VUMETERS
        End With
        ' Builds a get frame with no payload and queues it through add_Get_Command_NEO240EN.
        comando = convert_Command_To_NEO240EN_Protocol(nro_modulo, UDP_GET, Nothing)
        Me.add_Get_Command_NEO240EN(comando, True)
        comando = Nothing
fin:
        Me.tmrVumetersRead.Start()
    End Sub
#End Region

    ''' <summary>
    ''' Sends each reply to its parser by command id. A reply that arrives while another is being
    ''' processed is dropped, not queued. With Resume Next, an error in a parser continues at the
    ''' next statement, so the flag is still reset at the end.
    ''' </summary>
    Private Sub procesa_NEO240EN_Command(ByVal comando() As Byte)
        On Error Resume Next
        Static in_processing As Boolean
        Dim local_command() As Byte
        Dim cmd_id As UInt16
        Dim ptr As Int16

        If in_processing Then Exit Sub
        in_processing = True

        ' The parsers work on this private copy of the received buffer.
        ReDim local_command(0 To comando.Length - 1)
        BlockCopy(comando, 0, local_command, 0, comando.Length)

        ' The big-endian id is taken from bytes 2 and 3; bytes 0x01 and 0x2C give 300.
        cmd_id = local_command(2) * 256 + local_command(3)

        Select Case cmd_id

            Case NEO240EN_COMMAND_GET_PING, NEO240EN_COMMAND_GET_PING_FROM_SIME
                Me.procesa_Ping(local_command)

            Case NEO240EN_COMMAND_GET_VUMETERS
                Me.procesa_Vumetros_Full(local_command)
                RaiseEvent receive_Adau_Vum_Read()

            Case NEO240EN_COMMAND_GET_CHANNEL_VUMETERS
                Me.procesa_Vumetros_Canal(local_command)
                RaiseEvent receive_Adau_Vum_Read()

            Case NEO240EN_COMMAND_GET_SENSE_VUMETERS
                Me.procesa_Vumetros_Sense(local_command)
                RaiseEvent receive_Adau_Vum_Read()

            Case NEO240EN_COMMAND_GET_ADC_VUMETERS
                Me.procesa_Vumetros_ADC(local_command)
                RaiseEvent receive_Adau_Vum_Read()

            Case NEO240EN_COMMAND_GET_ZM_VUMETERS
                Me.procesa_Vumetros_ZM(local_command)

            Case NEO240EN_COMMAND_GET_ADAU_OTHER_CONFIG
                ptr = NEO240EN_COMMAND_HEADER_SIZE
                Me.procesa_Adau_Others_Config(local_command, ptr)
                RaiseEvent receive_Adau_Config_Data()
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_ADAU_CHANNEL_CONFIG
                ptr = NEO240EN_COMMAND_HEADER_SIZE
                Me.procesa_Adau_Channel_Config(local_command, ptr)
                RaiseEvent receive_Adau_Config_Data()
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_COBRANET_CONFIG
                Me.procesa_Cobranet_Config(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_LOG
                Me.procesa_Log(local_command)

            Case NEO240EN_COMMAND_GET_GPIO_STATUS
                Me.procesa_GPIO_Status(local_command)
                RaiseEvent data_Changed()

            ' This reply is accepted but not acted on.
            Case NEO240EN_COMMAND_GET_SYSTEM_STATUS

            Case NEO240EN_COMMAND_GET_NEO_DEVICE_INFO
                Me.procesa_Neo_Device_Info(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_KEY
                ' The key array is reallocated before the length check, so a reply whose length is
                ' not 44 clears any stored key.
                ReDim Me.neo.key(0 To 35)
                If comando.Length = 44 Then
                    Array.Copy(comando, NEO240EN_COMMAND_HEADER_SIZE, Me.neo.key, 0, 36)
                End If
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_GPC_INFO
                Me.procesa_GPC_Info(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_DISCOVER
                Me.procesa_Discover_Response(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_ZONES_STATUS, NEO240EN_COMMAND_GET_ZONES_STATUS_V2
                Me.procesa_Zones_Status(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_SOURCES_STATUS
                Me.procesa_Sources_Status(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_OUTPUTS_STATUS
                Me.procesa_Outputs_Status(local_command)
                RaiseEvent data_Changed()

            Case NEO240EN_COMMAND_GET_LINE_SUPERVISION_INFO
                Me.procesa_Line_Supervision_Info_Response(local_command)

            Case NEO240EN_COMMAND_GET_EVENTS_STATUS
                Me.procesa_Events_Status(local_command)

            Case NEO240EN_COMMAND_GET_INSTALLED_TRIGGERS
                Me.procesa_Installed_Triggers_Response(local_command)

            Case NEO240EN_COMMAND_GET_INSTALLED_EVENTS
                Me.procesa_Installed_Events_Response(local_command)

            Case NEO240EN_COMMAND_GET_INSTALLED_CONDITIONS
                Me.procesa_Installed_Conditions_Response(local_command)

            Case NEO240EN_COMMAND_GET_INSTALLED_ACTIONS
                Me.procesa_Installed_Actions_Response(local_command)

            Case NEO240EN_COMMAND_GET_AUDIO_RECORD_LIST
                Me.procesa_Audio_Records_List(local_command)

            Case NEO240EN_COMMAND_GET_AUDIO_RECORD_INFO
                Me.procesa_Audio_Records_Info(local_command)

            Case NEO240EN_COMMAND_GET_INSTALLED_PRESETS
                Me.procesa_Installed_Presets_Response(local_command)

            Case NEO240EN_COMMAND_GET_AMP_SUPERVISION_DATA
                Me.procesa_Amplifier_Supervision_Data(local_command)

            Case NEO240EN_COMMAND_GET_AMP_SUPERVISION_CONFIG_OLD
                Me.procesa_Amplifier_And_Power_Config_Old(local_command)

            Case NEO240EN_COMMAND_GET_AMP_SUPERVISION_CONFIG
                Me.procesa_Amplifier_And_Power_Config(local_command)

            Case NEO240EN_COMMAND_GET_ACSI_DEVICES
                Me.procesa_ACSI_Devices_Response(local_command)

            Case NEO240EN_COMMAND_GET_ACSI_BUTTON_CONFIG
                Me.procesa_ACSI_Buttons_Response(local_command)

            Case NEO240EN_COMMAND_GET_ACSI_FIRMWARE_FILES
                Me.procesa_ACSI_Firmware_Files(local_command)

            Case NEO240EN_COMMAND_GET_SYS_STATUS_FLAGS
                Me.procesa_System_Status_Flags(local_command)

            Case NEO240EN_COMMAND_GET_ERRORS_VECTOR
                Me.procesa_System_Errors_Vector(local_command)

            Case NEO240EN_COMMAND_GET_SERIAL_PORTS_CONFIG
                Me.procesa_Serial_Ports_Config(local_command)

            Case NEO240EN_COMMAND_GET_VCC_CONFIG
                Me.procesa_VCC_Devices_Config(local_command)

            Case NEO240EN_COMMAND_GET_SOURCES_CN_STATUS
                Me.procesa_Sources_CN_Status(local_command)

            Case NEO240EN_COMMAND_GET_SOURCES_BROADCAST
                Me.procesa_Sources_Broadcast(local_command)


            Case NEO240EN_COMMAND_GET_COBRANET_VUMETERS
                Me.procesa_Cobranet_Vumeters(local_command)


            Case NEO240EN_COMMAND_GET_DEVICE_TIME
                Me.procesa_Device_Time(local_command)

            Case NEO240EN_COMMAND_GET_FLEXNET_DEVICE_INFO
                Me.procesa_Flexnet_Device_Info(local_command)

            Case NEO240EN_COMMAND_GET_NEO_EXTENSION_ZM
                Me.procesa_Neo_Extension_ZM(local_command)

            Case NEO240EN_COMMAND_GET_FLEX_LINK_MONITOR
                Me.procesa_Flex_Ping_Monitor(local_command)

            ' These Sime-only replies are dropped unless connected from Sime.
            Case NEO240EN_COMMAND_GET_ZONES_FROM_SIME
                If Me.ConnectedFromSime Then Me.procesa_Zones_Status_From_Sime(local_command)

            Case NEO240EN_COMMAND_GET_OUTPUTS_FROM_SIME
                If Me.ConnectedFromSime Then Me.procesa_Outputs_Status_From_Sime(local_command)

            Case NEO240EN_COMMAND_GET_485_SELF_TEST_RESULT
                Me.procesa_Serial_Self_Test_Result(local_command)

            Case NEO240EN_COMMAND_GET_ETX_COMM_CONFIG
                Me.procesa_ETX_Comm_Config(local_command)

            Case NEO240EN_COMMAND_GET_ETX_COMM_READ_REGISTERS_V1
                Me.procesa_ETX_Comm_Read_Registers_v1(local_command)

            Case NEO240EN_COMMAND_GET_ETX_COMM_READ_REGISTERS_V2
                Me.procesa_ETX_Comm_Read_Registers_v2(local_command)

            Case NEO240EN_COMMAND_GET_LAST_EPS_READBACK
                Me.procesa_EPS_Last_Readback(local_command)

            Case NEO240EN_COMMAND_GET_PLAYER_STATUS
                Me.procesa_Player_Status(local_command)

        End Select

        in_processing = False
    End Sub

    ''' <summary>
    ''' Handles firmware-update notifications. Up to 3 error retries resend the stored file, so an
    ''' update gets at most four attempts before firmware_update_result(False) is raised. Reentrant
    ''' calls are dropped.
    ''' </summary>
    Private Sub procesa_Notify_Command(ByRef command() As Byte)
        On Error GoTo fin
        Static in_processing As Boolean
        Dim cmd_id As UInt16
        If in_processing Then Exit Sub
        in_processing = True

        cmd_id = command(2) * 256 + command(3)
        Select Case cmd_id
            Case NEO240EN_COMMAND_NOTIFY_FW_UPDATE_SUCCESS
                'Start New Firmware Update
                RaiseEvent firmware_update_result(True)
                Me.firmware_update_control.working = False
                Me.firmware_update_control.retries = 0

            Case NEO240EN_COMMAND_NOTIFY_FW_UPDATE_ERROR
                'Already working of firmware update!
                If Me.firmware_update_control.working Then
                    If Me.firmware_update_control.retries < 3 Then
                        Me.firmware_update_control.retries += 1
                        Me.foSetNEOFirmwareUpdate(Me.firmware_update_control.filename, Me.firmware_update_control.sendfile, False)
                    Else
                        Me.firmware_update_control.working = False
                        RaiseEvent firmware_update_result(False)
                    End If
                End If
        End Select
fin:
        in_processing = False
    End Sub

    ''' <summary>
    ''' Stores the version byte for each category from a ping reply and marks the data stale when a
    ''' tracked category changed. Replies no longer than the header are ignored entirely.
    ''' </summary>
    Private Sub procesa_Ping(ByRef command() As Byte)
        On Error Resume Next
        Dim cambio_detectado As Boolean
        Dim index As Byte

        cambio_detectado = False
        If command.Length <= NEO240EN_COMMAND_HEADER_SIZE Then
            GoTo fin
        End If
        ' Any valid ping resets the retry count, counts toward the more-than-two-pings rule for
        ' the on-date state, and re-enables the updater.
        Me.NEO240EN_PING_RETRIES = 0
        Me.NEO240EN_PING_COUNT_SINCE_LAST_SET_CMD += 1
        Me.NEO240EN_ENABLE_PARAM_UPDATER = True

        For index = 0 To Me.NEO240EN_DATA_VERSION_IN_NEO.Length - 1
            ' Categories beyond the reply's length get 0 on both sides, so they match. For
            ' example, a reply with 30 payload bytes zeroes indexes 30 and up.
            If index + NEO240EN_COMMAND_HEADER_SIZE < command.Length Then
                Me.NEO240EN_DATA_VERSION_IN_NEO(index) = command(index + NEO240EN_COMMAND_HEADER_SIZE)
            Else
                Me.NEO240EN_DATA_VERSION_IN_NEO(index) = 0
                Me.NEO240EN_DATA_VERSION_IN_DLL(index) = 0
            End If
            If Me.NEO240EN_DATA_VERSION_IN_NEO(index) <> Me.NEO240EN_DATA_VERSION_IN_DLL(index) And Me.NEO240EN_DATA_VERSION_SYNC_ENABLE(index) Then

                ' The listed indexes still update their stored versions but never switch the timer
                ' to fast mode; extension devices exclude more of them.
                If Me.neo.deviceInfo.extension Then
                    If index <> 20 And index <> 22 And index <> 23 And index <> 24 And index <> 25 And index <> 26 And index <> 27 And index <> 28 _
                    And index <> 30 And index <> 31 And index <> 32 And index <> 33 And index <> 36 And index <> 37 And index <> 38 And index <> 39 Then
                        cambio_detectado = True
                    End If
                Else
                    If index <> 27 And index <> 23 And index <> 24 And index <> 25 And index <> 26 And index <> 41 Then
                        cambio_detectado = True
                    End If
                End If


            End If
        Next

        ' This only marks data stale; the updater alone sets the on-date state back to True.
        If cambio_detectado Then
            Me.tmrParamUpdater.Interval = TIMER_PERIOD_FAST
            Me.NEO240EN_DATA_ON_DATE = False
        End If
fin:
    End Sub

End Class
