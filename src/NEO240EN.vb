' Keeps the link to one NEO240EN device: it holds the live configuration and an offline copy,
' builds fixed-model defaults, and opens a UDP unicast and broadcast connection with a sending
' thread and three timers. pOpen must run before any other member does real work, because it
' creates the command lists, semaphores, version tables and sockets that the rest reads. Per-group
' data versions held here are compared with the versions reported by the device to decide whether
' cached data is current, and groups whose sync is disabled always count as current. Dispose first
' finishes or aborts file transfers while the link is still up, then stops the thread and timers
' and closes the sockets.
Imports System.IO
Imports System.Threading

Partial Public Class NEO240EN
    Implements IDisposable

#Region "TYPES & CONSTANTS"

    Private EXTRA_INFO_FILENAME As String = "extra.nfo"
    '---------------------------------------------------------------
    ' DEVICE INFO
    '---------------------------------------------------------------
    Private neo As sNEO240EN_NEO_CONFIG = New sNEO240EN_NEO_CONFIG()
    ''' <summary>
    ''' Separate configuration returned by NeoConfig whenever the link is not both connected and
    ''' online, so offline edits never touch the live copy.
    ''' </summary>
    Private neo_off As sNEO240EN_NEO_CONFIG = New sNEO240EN_NEO_CONFIG()

#End Region

#Region "PRIVATE VARIABLES"
    ''' <summary>
    ''' Overall up-to-date flag; CheckParamIsOnDate returns it for NEO_DATA_VERSIONS.ALL, and
    ''' SetParameterSyncEnable clears it whenever a group's sync is switched on.
    ''' </summary>
    Private NEO240EN_DATA_ON_DATE As Boolean = False
    Private NEO240EN_PING_COUNT_SINCE_LAST_SET_CMD As Integer = 0
    Private NEO240EN_AUDIO_RECORD_SUBSCRIPTION_ACTIVE As Boolean = False
    Private NEO240EN_AUDIO_RECORD_ON_DATE As Boolean = False
    Private neo_device_date_time_received As Boolean = False
    Private vumeters_read_mode_local As Boolean = False
    Private last_Get_Command_Retries As Byte = 0

    ''' <summary>
    ''' Both paths start as the application base directory; pOpen builds the zone manager extra info
    ''' file path from workingPath.
    ''' </summary>
    Private dllPath As String = System.AppDomain.CurrentDomain.BaseDirectory
    Private workingPath As String = System.AppDomain.CurrentDomain.BaseDirectory
    '-------------------------------------------------------------
    'Disposable control
    '-------------------------------------------------------------	

    Private NEO240EN_CONECTADO As Boolean = False
    ''' <summary>
    ''' Set True by pOpen before any reply arrives; OnDate treats every group as current while this
    ''' is False.
    ''' </summary>
    Private NEO240EN_ONLINE As Boolean = False
    Private NEO240EN_UPDATING_SYSTEM_CONFIG As Boolean = False
    Private NEO240EN_Broadcast_Mode As Boolean = False
    ''' <summary>
    ''' Guards Dispose(Boolean) so that its release steps run at most once.
    ''' </summary>
    Private _disposed As Boolean = False
    Private enableTimeAutoUpdate As Boolean = True
    Private errorsVector As Boolean() = Nothing

#Region "EMERGENCY MODE CONTROL"
    Private EnableAllActionsInEMG As Boolean = False
#End Region


#Region "BR CONNECTED FROM SIME"
    Private ConnectedFromSime As Boolean = False
#End Region

#Region "FLEX IMPORT CONTROL VARIABLES"
    Private FlexImportResultOK As Boolean = False
#End Region


    ''' <summary>
    ''' Id of the current process, read once in the private constructor.
    ''' </summary>
    Private myPid As Integer = 0

    ''' <summary>
    ''' Per-instance copies of shared file name constants, so one instance can use its own names
    ''' without changing the shared values.
    ''' </summary>
    Private ZM_EXTRA_INFO_LOCAL_FILENAME As String = ZM_EXTRA_INFO_FILENAME
    Private UDP_FILE_LOCAL_TEMP_FILENAME As String = UDP_FILE_TEMP_FILENAME_BASE
    Private ACSI_LOCAL_CONFIG_FILENAME As String = ACSI_CONFIG_FILENAME
    Private NEO_EVENT_MANAGER_LOCAL_FILENAME As String = NEO_EVENT_MANAGER_FILENAME
    Private NEO_FLEX_IMPORT_LOCAL_FILENAME As String = NEO_FLEX_IMPORT_FILENAME

    Private _Mutex As Mutex = New Mutex()
#End Region

#Region "EVENTS"
    ''' <summary>
    ''' Private events can only be raised and handled inside this class; the Public ones below are
    ''' what callers can subscribe to.
    ''' </summary>
    Private Event receive_Adau_Config_Data As receive_Adau_Config_DataEventHandler
    Private Event receive_Adau_Vum_Read As receive_Adau_Vum_ReadEventHandler
    Private Event received_Log As received_LogEventHandler
    Private Event data_Changed As data_ChangedEventHandler
    Private Event event_Manager_On_Date As event_Manager_On_DateEventHandler
    Private EVENT_MANAGER_DATA_ON_DATE As Boolean = False
    Private NEO240EN_EVENT_SUBSCRIPTION_ACTIVE As Boolean = False
    Private EVENT_MANAGER_EDIT_MODE As Boolean = False
    Public Event data_On_Date As data_On_DateEventHandler
    Public Event evEMGStatusChanged As evEMGStatusChangedEventHandler
    Public Event evAcsiModeChanged As evAcsiModeChangedEventHandler
    Public Event evInstallationVersionChanged As evInstallationVersionChangedEventHandler
    Private Event udp_file_transfer_ok As udp_file_transfer_okEventHandler
    Private Event udp_file_transfer_error As udp_file_transfer_errorEventHandler
    Private Event udp_file_transfer_denied As udp_file_transfer_deniedEventHandler
    Private Event udp_file_transfer_aborted As udp_file_transfer_abortedEventHandler
    Private Event amp_supervisor_new_data As amp_supervisor_new_dataEventHandler
    Private Event unplug_to_finish_fw_update As unplug_to_finish_fw_updateEventHandler
    Private Event cobranet_vumeters_received As cobranet_vumeters_receivedEventHandler
    Private Event evSimeZoneRoutingChanged As evSimeZoneRoutingChangedEventHandler
    Private Event evSimeZoneGainChanged As evSimeZoneGainChangedEventHandler
    Private Event evSimeSourcesGainChanged As evSimeSourcesGainChangedEventHandler
    Private Event firmware_update_result As firmware_update_resultEventHandler
    Private Event evCommToolRegValReceived As evCommToolRegValReceivedEventHandler
    Private Event evAllAudioFileTxDone As evAllAudioFileTxDoneEventHandler
    Public Event device_reset_occurred As device_reset_occurredEventHandler

    Private Event evAudioFileTxError As evAudioFileTxErrorEventHandler
    Private Event evAudioFileTxSuccess As evAudioFileTxSuccessEventHandler
#End Region

    Private LOCAL_WAV_AUX_FILENAME As String = DEFAULT_WAV_AUX_FILENAME

#Region "CONSTRUCT"
    ''' <summary>
    ''' The public constructor leaves the model unfixed, so no model defaults are written, and
    ''' records the culture of the calling thread.
    ''' </summary>
    Public Sub New()
        Me.New(False, 0)
        cltInfo = Thread.CurrentThread.CurrentCulture
    End Sub
    ''' <summary>
    ''' On Error Resume Next makes any failing statement be skipped, so a failed process lookup only
    ''' leaves myPid at 0.
    ''' </summary>
    Private Sub New(ByVal fixedModel As Boolean, ByVal neoModel As NEO_DEVICE_MODELS)
        On Error Resume Next
        Dim pItem As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess
        myPid = pItem.Id
        pItem = Nothing
        neo.deviceInfo.fixedModel = fixedModel
        ' With fixedModel False only the flag is stored; outputs, role and priority are left at
        ' their defaults for later filling.
        If fixedModel Then
            neo.deviceInfo.modelCode = neoModel
            ' Master models get 8 outputs, master True and conductor priority 128; extension
            ' models get master False, priority 0, and 8 or 4 outputs depending on the model. For
            ' example NEO4500E gives 4 outputs, extension True and priority 0.
            Select Case neoModel
                Case NEO_DEVICE_MODELS.NEO8060, NEO_DEVICE_MODELS.NEO8060standalone
                    neo.deviceInfo.outputsCount = 8
                    neo.deviceInfo.extension = False
                    neo.deviceInfo.master = True
                    neo.deviceInfo.conductorPriority = 128
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                Case NEO_DEVICE_MODELS.NEO8120, NEO_DEVICE_MODELS.NEO8120standalone
                    neo.deviceInfo.outputsCount = 8
                    neo.deviceInfo.extension = False
                    neo.deviceInfo.master = True
                    neo.deviceInfo.conductorPriority = 128
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                Case NEO_DEVICE_MODELS.NEO8120E
                    neo.deviceInfo.outputsCount = 8
                    neo.deviceInfo.extension = True
                    neo.deviceInfo.master = False
                    neo.deviceInfo.conductorPriority = 0
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                Case NEO_DEVICE_MODELS.NEO8250E
                    neo.deviceInfo.outputsCount = 8
                    neo.deviceInfo.extension = True
                    neo.deviceInfo.master = False
                    neo.deviceInfo.conductorPriority = 0
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                Case NEO_DEVICE_MODELS.NEO4250E, NEO_DEVICE_MODELS.NEO4250E_L
                    neo.deviceInfo.outputsCount = 4
                    neo.deviceInfo.extension = True
                    neo.deviceInfo.master = False
                    neo.deviceInfo.conductorPriority = 0
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                Case NEO_DEVICE_MODELS.NEO4500E
                    neo.deviceInfo.outputsCount = 4
                    neo.deviceInfo.extension = True
                    neo.deviceInfo.master = False
                    neo.deviceInfo.conductorPriority = 0
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                Case NEO_DEVICE_MODELS.NEO4500LE
                    neo.deviceInfo.outputsCount = 4
                    neo.deviceInfo.extension = True
                    neo.deviceInfo.master = False
                    neo.deviceInfo.conductorPriority = 0
                    neo.deviceInfo.modelo = fsGetNeoDeviceModelsString(neoModel, False)
                ' A model not listed here keeps only fixedModel and modelCode; its outputs, role
                ' and model string stay unset.
                Case Else

            End Select
        End If

    End Sub
#End Region

#Region "DISPOSE"
    ''' <summary>
    ''' Transfer cleanup runs only while connected and online on a master with etxFwVer of at least
    ''' 124, so the device can still receive the pending zone manager extra info before the sockets
    ''' close.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        On Error Resume Next
        If Me.Connected And Me.Online Then
            If Me.neo.deviceInfo.master Then
                If Me.neo.deviceInfo.etxFwVer >= 124 Then
                    '----------------------------------------------------------------------------------
                    ' If any TX is on going --> abort it
                    '----------------------------------------------------------------------------------
                    If (Me.th.sending And Me.th.internalOpCode <> FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO) Or Me.th.recieving Then
                        Me.foUdpFileAbortTransfers_Local()
                        Thread.Sleep(20)
                    End If
                    ' Pending extra info changes are sent only when nothing is sending, followed
                    ' by a 200 ms wait for the transfer to start.
                    If Me.ZMExtraInfoControl.changes2send And Me.th.sending = False Then
                        foImportZoneManagerExtraInfo(ZMExtraInfoControl.fileName, True)
                        Thread.Sleep(200)
                    End If

                    ' If the import is still sending, a further 500 ms is given before its result
                    ' is checked.
                    If Me.th.sending And Me.th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then Thread.Sleep(500)
                    ' After a successful send the temporary import file is removed and
                    ' foSetImportZMExtraInfo is called to apply it on the device.
                    If Me.ZMExtraInfoControl.sentOK Then
                        If File.Exists(ZMExtraInfoControl.fileName) Then File.Delete(ZMExtraInfoControl.fileName)
                        foSetImportZMExtraInfo()
                        Thread.Sleep(20)
                    End If
                End If
            End If
        End If
        ' Audio file transfers are aborted whatever the connection state, and their timer and
        ' queues are released before the socket teardown in Dispose(True).
        Me.foAbortAllAudioFileTx()

        If Not audioTx.timer Is Nothing Then
            audioTx.timer.Dispose()
            audioTx.timer = Nothing
        End If
        Me.audioTx.queue = Nothing
        Me.audioTx.done = Nothing
        ' GC.SuppressFinalize follows the standard dispose pattern, so only this explicit path
        ' releases the resources.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' With disposing False nothing is released and _disposed stays False.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        On Error Resume Next
        If Me._disposed Then Exit Sub

        If disposing Then

            ' Another abort attempt catches transfers that the block above skipped, such as those
            ' on non-master devices; the 100 ms wait runs even when the link is down.
            If Me.th.sending Or Me.th.recieving Then
                If Me.Connected Then
                    Me.foUdpFileAbortTransfers_Local()
                End If
                Thread.Sleep(100)
            End If

            ' Make sure this code runs once only
            Me._disposed = True
            ' Clearing the flag makes Connected return False, so the status properties report
            ' defaults from here on.
            Me.NEO240EN_CONECTADO = False
            If Not Me.Hebra Is Nothing Then
                Me.Hebra.Abort()
            End If
            ' Timers are stopped before the sockets close and are disposed only afterwards.
            If Not tmrPingUnicast Is Nothing Then
                Me.tmrPingUnicast.Stop()
            End If
            If Not tmrParamUpdater Is Nothing Then
                Me.tmrParamUpdater.Stop()
            End If
            If Not tmrVumetersRead Is Nothing Then
                Me.tmrVumetersRead.Stop()
            End If
            ' Sockets are closed and set to Nothing, so later DataArrival handling cannot reach
            ' them through these fields.
            If Not Me.sckUnicast Is Nothing Then
                Me.sckUnicast.Close()
                Me.sckUnicast = Nothing
            End If
            If Not Me.sckBroadcast Is Nothing Then
                Me.sckBroadcast.Close()
                Me.sckBroadcast = Nothing
            End If
            If Not Me.tmrPingUnicast Is Nothing Then
                Me.tmrPingUnicast.Close()
                Me.tmrPingUnicast.Dispose()
                Me.tmrPingUnicast = Nothing
            End If
            If Not Me.tmrParamUpdater Is Nothing Then
                Me.tmrParamUpdater.Close()
                Me.tmrParamUpdater.Dispose()
                Me.tmrParamUpdater = Nothing
            End If
            If Not Me.tmrVumetersRead Is Nothing Then
                Me.tmrVumetersRead.Close()
                Me.tmrVumetersRead.Dispose()
                Me.tmrVumetersRead = Nothing
            End If
            ' Command lists and semaphores are dropped, so the instance cannot be reused without
            ' another pOpen, which recreates them.
            Me.list_Get_Command_NEO240EN = Nothing
            Me.list_Set_Command_NEO240EN = Nothing
            Me.Semaforo_Lista_Set_NEO240EN = Nothing
            Me.Semaforo_Lista_Get_NEO240EN = Nothing
            Me.vumetros = Nothing
            If Not Me.Hebra Is Nothing Then
                Thread.Sleep(1)
                Me.Hebra = Nothing
            End If
        End If

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Becomes True only on a ping tick after pOpen, and False again in Dispose(True).
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            On Error Resume Next
            Return Me.NEO240EN_CONECTADO
        End Get
    End Property
    ''' <summary>
    ''' Set by pOpen before any device reply; it does not by itself mean that the device answered.
    ''' </summary>
    Public ReadOnly Property Online() As Boolean
        Get
            On Error Resume Next
            Return Me.NEO240EN_ONLINE
        End Get
    End Property
    ''' <summary>
    ''' Unless the device is both connected and online, this returns neo_off, the separate config
    ''' that offline edits change.
    ''' </summary>
    Public ReadOnly Property NeoConfig() As sNEO240EN_NEO_CONFIG
        Get
            On Error Resume Next
            If Me.Connected And Me.NEO240EN_ONLINE Then
                Return Me.neo
            Else
                Return Me.neo_off
            End If
        End Get
    End Property
    ''' <summary>
    ''' While not online every group reports current, so offline editing never waits on
    ''' synchronisation.
    ''' </summary>
    Public ReadOnly Property OnDate(Optional ByVal param As NEO_DATA_VERSIONS = NEO_DATA_VERSIONS.ALL) As Boolean
        Get
            On Error Resume Next
            If Me.NEO240EN_ONLINE = False Then Return True
            Return Me.CheckParamIsOnDate(param)
        End Get
    End Property
    ''' <summary>
    ''' ALL returns the overall flag; out-of-range ids return False; groups with sync disabled
    ''' return True. Otherwise the versions must match: with sync on, DLL version -1 and device
    ''' version 5, the result is False.
    ''' </summary>
    Private ReadOnly Property CheckParamIsOnDate(ByVal param As NEO_DATA_VERSIONS) As Boolean
        Get
            On Error Resume Next
            If param = NEO_DATA_VERSIONS.ALL Then Return NEO240EN_DATA_ON_DATE
            If param >= NEO_DATA_VERSIONS.TOTAL_COUNT Then Return False
            If Not GetParameterSyncEnable(param) Then Return True
            If NEO240EN_DATA_VERSION_IN_DLL(param) <> NEO240EN_DATA_VERSION_IN_NEO(param) Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property ampSupervisionData() As stSUPERVISION_DATA
        Get
            On Error Resume Next
            Return supervisionData
        End Get
    End Property
    ''' <summary>
    ''' Zone 0 asks for the system-wide flag; a zone number asks for that zone's flag, read only on
    ''' a master. When not connected, or when the index fails under On Error Resume Next, the result
    ''' stays False.
    ''' </summary>
    Public ReadOnly Property EmergencyStatusActive(Optional ByVal zoneId As UInt16 = 0) As Boolean
        Get
            On Error Resume Next
            EmergencyStatusActive = False
            If Not Me.Connected Then Exit Property
            If zoneId = 0 Then
                EmergencyStatusActive = Me.neo.systemStatus.EMG_Active
            Else
                If Me.neo.deviceInfo.master Then
                    ' When connected from SIME, zones are 1-based in sime_info and bounded by
                    ' zonesCount; otherwise they come from the zone manager array, with zone 3
                    ' read at index 2.
                    If Me.ConnectedFromSime Then
                        If zoneId >= 1 And zoneId <= Me.neo.sime_info.zonesCount Then
                            EmergencyStatusActive = Me.neo.sime_info.zones(zoneId - 1).emgActive
                        End If
                    Else
                        If Not (Me.neo.zm.zones Is Nothing) Then
                            If zoneId <= Me.neo.zm.zones.Length Then
                                EmergencyStatusActive = Me.neo.zm.zones(zoneId - 1).emgActive
                            End If
                        End If
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same zone rules as EmergencyStatusActive, read from the failure flags.
    ''' </summary>
    Public ReadOnly Property FailureStatusActive(Optional ByVal zoneId As UInt16 = 0) As Boolean
        Get
            On Error Resume Next
            FailureStatusActive = False
            If Not Me.Connected Then Exit Property
            If zoneId = 0 Then
                FailureStatusActive = Me.neo.systemStatus.FLT_Active
            Else
                If Me.neo.deviceInfo.master Then
                    If Me.ConnectedFromSime Then
                        If zoneId >= 1 And zoneId <= Me.neo.sime_info.zonesCount Then
                            FailureStatusActive = Me.neo.sime_info.zones(zoneId - 1).fltActive
                        End If
                    Else
                        If Not (Me.neo.zm.zones Is Nothing) Then
                            If zoneId <= Me.neo.zm.zones.Length Then
                                FailureStatusActive = Me.neo.zm.zones(zoneId - 1).fltActive
                            End If
                        End If
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same zone rules as EmergencyStatusActive, read from the disarm flags.
    ''' </summary>
    Public ReadOnly Property DisarmStatusActive(Optional ByVal zoneId As UInt16 = 0) As Boolean
        Get
            On Error Resume Next
            DisarmStatusActive = False
            If Not Me.Connected Then Exit Property
            If zoneId = 0 Then
                DisarmStatusActive = Me.neo.systemStatus.DIS_Active
            Else
                If Me.neo.deviceInfo.master Then
                    If Me.ConnectedFromSime Then
                        If zoneId >= 1 And zoneId <= Me.neo.sime_info.zonesCount Then
                            DisarmStatusActive = Me.neo.sime_info.zones(zoneId - 1).disActive
                        End If
                    Else
                        If Not (Me.neo.zm.zones Is Nothing) Then
                            If zoneId <= Me.neo.zm.zones.Length Then
                                DisarmStatusActive = Me.neo.zm.zones(zoneId - 1).disarmed
                            End If
                        End If
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 whenever not connected; it has no error handler, so an exception while reading
    ''' would reach the caller.
    ''' </summary>
    Public ReadOnly Property InstallationVersion() As UInt32
        Get
            If Not Me.Connected Then
                Return 0
            Else
                Return Me.neo.deviceInfo.installationVersion
            End If
        End Get
    End Property

#End Region

#Region "COMM: VUMETERS"
    Private ReadOnly Property Vumeters() As sNEO240EN_VUMETERS
        Get
            On Error Resume Next
            Return vumetros
        End Get

    End Property
#End Region

#Region "NEO: GENERAL"

    ''' <summary>
    ''' Opens the connection to the device at ip and UDP port: creates the sockets, the command
    ''' lists and their semaphores, the version tables and the timers, and starts the sending
    ''' thread and the ping. Connected turns True on the first ping tick.
    ''' </summary>
    Public Function pOpen(ByVal ip As String, ByVal port As Integer) As Collection
        ' Address, port and the online flag are set first; the ping and the sending thread read
        ' them once started.
        NEO_IP = ip
        NEO_Port = port
        NEO240EN_ONLINE = True

        ' Count-1 semaphores act as locks around the set and get command lists shared by the
        ' thread and the timers.
        Semaforo_Lista_Set_NEO240EN = New Semaphore(1, 1)
        Semaforo_Lista_Get_NEO240EN = New Semaphore(1, 1)
        list_Set_Command_NEO240EN = New Collection
        list_Get_Command_NEO240EN = New Collection

        ' One slot per data group; each DLL version starts at -1, marking the group as not yet
        ' read from the device.
        ReDim NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.TOTAL_COUNT - 1)
        ReDim NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.TOTAL_COUNT - 1)
        ReDim NEO240EN_DATA_VERSION_SYNC_ENABLE(NEO_DATA_VERSIONS.TOTAL_COUNT - 1)
        For i As Integer = 0 To NEO240EN_DATA_VERSION_IN_DLL.Length - 1
            NEO240EN_DATA_VERSION_IN_DLL(i) = -1
        Next
        ' Sync is switched on only for these groups; every other group keeps sync disabled and so
        ' counts as current in CheckParamIsOnDate.
        For Each group As NEO_DATA_VERSIONS In {NEO_DATA_VERSIONS.NEO_DEVICE_INFO, NEO_DATA_VERSIONS.SYSTEM_FLAGS, NEO_DATA_VERSIONS.ZM_ZONES,
                                                NEO_DATA_VERSIONS.ZM_SOURCES, NEO_DATA_VERSIONS.ZM_OUTPUTS, NEO_DATA_VERSIONS.SOURCES_CN,
                                                NEO_DATA_VERSIONS.ZM_EXTRA_INFO}
            SetParameterSyncEnable(group, True)
        Next

        ' Indices 0 to 7 give 8 per-channel entries and indices 0 to 1 give 2 per-amplifier
        ' entries; supervisionData below uses the same sizes.
        With vumetros
            ReDim .inCh(7) : ReDim .sense(7) : ReDim .outCh(7) : ReDim .adc_adau(7) : ReDim .adc_uC(7)
            ReDim .dc_on(1) : ReDim .vBat(1) : ReDim .ac_F(1) : ReDim .ac_V(1) : ReDim .ac_I(1) : ReDim .ac_P(1)
        End With
        ReDim supervisionData.amp(1)
        ReDim supervisionData.ch(7)
        th.fileMutex = New Mutex()
        ZMExtraInfoControl.semaphore = New Semaphore(1, 1)
        ZMExtraInfoControl.fileName = Path.Combine(workingPath, ZM_EXTRA_INFO_IMPORT_FILENAME)
        With ZMExtraInfoControl
            ' Empty arrays rather than Nothing, so code that takes Length or loops over them finds
            ' zero items.
            .removedSources = {} : .removedOutputs = {} : .removedZones = {}
            .newSourcesInfoId = {} : .newSourcesInfoName = {} : .newSourcesInfoDesc = {}
        End With

        ' Handlers are attached straight after each socket is created, so replies are routed
        ' before the ping timer starts.
        sckUnicast = New Tools.UDP(ip, port)
        AddHandler sckUnicast.DataArrival, AddressOf sckUnicast_DataArrival
        sckBroadcast = New Tools.UDPBroadcast(ip, port)
        AddHandler sckBroadcast.DataArrival, AddressOf sckBroadcast_DataArrival

        ' 500 ms between pings, as OnTimedEvent_tmrPingUnicast counts its ticks.
        tmrPingUnicast = New System.Timers.Timer(500)
        AddHandler tmrPingUnicast.Elapsed, AddressOf OnTimedEvent_tmrPingUnicast
        ' The first ping tick starts the updater; startVumetersRead starts the vumeters.
        tmrParamUpdater = New System.Timers.Timer(TIMER_PERIOD_NORMAL)
        AddHandler tmrParamUpdater.Elapsed, AddressOf OnTimedEvent_tmrParamUpdater
        tmrVumetersRead = New System.Timers.Timer(VUM_READ_PERIOD)
        AddHandler tmrVumetersRead.Elapsed, AddressOf OnTimedEvent_tmrVumetersRead

        ' As a background thread, Main does not keep the process alive; it starts before the ping
        ' timer, which is started last.
        Hebra = New Thread(AddressOf Main)
        Hebra.IsBackground = True
        Hebra.Start()
        tmrPingUnicast.Start()
        ' Returns OK without waiting for a reply; whether the device answers shows later through
        ' Connected.
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Same as calling Dispose, with any error ignored.
    ''' </summary>
    Public Sub pClose()
        On Error Resume Next
        Me.Dispose()
    End Sub


#End Region

#Region "FORMS & TOOLS CONTROL"
    ''' <summary>
    ''' Out-of-range ids other than ALL are ignored. ALL runs over every group from ADAU_INPUT_CH_1
    ''' to ETX_COMM.
    ''' </summary>
    Private Sub SetParameterSyncEnable(ByRef id As NEO_DATA_VERSIONS, ByRef enable As Boolean)
        On Error Resume Next
        If (id >= NEO_DATA_VERSIONS.TOTAL_COUNT And id <> NEO_DATA_VERSIONS.ALL) Then Exit Sub
        Dim lastId As NEO_DATA_VERSIONS
        Dim firstId As NEO_DATA_VERSIONS = If(id = NEO_DATA_VERSIONS.ALL, NEO_DATA_VERSIONS.ADAU_INPUT_CH_1, id)
        lastId = If(id = NEO_DATA_VERSIONS.ALL, NEO_DATA_VERSIONS.ETX_COMM, id)
        For n As NEO_DATA_VERSIONS = firstId To lastId
            ' SYSTEM_FLAGS and NEO_DEVICE_INFO are forced on and cannot be disabled, even through
            ' ALL.
            If n = NEO_DATA_VERSIONS.SYSTEM_FLAGS Or n = NEO_DATA_VERSIONS.NEO_DEVICE_INFO Then
                NEO240EN_DATA_VERSION_SYNC_ENABLE(n) = True
                Continue For
            End If
            ' Only a real change resets the group: its DLL version goes to -1, and switching it on
            ' also clears the overall flag. For example, ZM_ZONES going from False to True gets
            ' version -1 and NEO240EN_DATA_ON_DATE False; a second call with True changes nothing.
            If NEO240EN_DATA_VERSION_SYNC_ENABLE(n) = enable Then
                Continue For
            End If
            NEO240EN_DATA_VERSION_SYNC_ENABLE(n) = enable
            NEO240EN_DATA_VERSION_IN_DLL(n) = -1
            If enable Then
                NEO240EN_DATA_ON_DATE = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns False for out-of-range ids and before pOpen has allocated the table, so in those
    ''' cases CheckParamIsOnDate treats the group as current.
    ''' </summary>
    Private Function GetParameterSyncEnable(ByRef id As NEO_DATA_VERSIONS) As Boolean
        If id >= NEO_DATA_VERSIONS.TOTAL_COUNT Then Return False
        If NEO240EN_DATA_VERSION_SYNC_ENABLE Is Nothing Then Return False
        If NEO240EN_DATA_VERSION_SYNC_ENABLE.Length <= id Then Return False
        Return NEO240EN_DATA_VERSION_SYNC_ENABLE(id)
    End Function
#End Region

End Class
