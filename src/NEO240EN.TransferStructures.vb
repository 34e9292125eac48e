' Declares the value types and delegate signatures that the partial class NEO240EN uses to hold
' per-task state. That state covers UDP file transfers and firmware-update control, ECI inputs,
' isolator channels, player slots, I/O pins, power and amplifier supervision, and zone-manager
' extra-info sending. The structures marked Serializable keep their configuration fields through
' serialization. Their NonSerialized fields, such as live readings, errors and status, come back
' as False, zero or Nothing. Because these are structures, assigning one copies its plain fields,
' but its arrays, streams, timers, mutexes and semaphores stay shared between the copies.
#Region "Imports"

Imports System.IO
Imports System.Threading

#End Region

Partial Public Class NEO240EN

#Region "Structs"

    ''' <summary>
    ''' Holds both plain flags and handle objects, so a copy taken for reading gets its own flags
    ''' while its stream, timer, mutex and frame buffer still act on the original objects.
    ''' </summary>
    Private Structure sUDP_FILE_TRANSFER
        ''' <summary>
        ''' A Threading.Mutex belongs to the thread that acquires it and must be released on that
        ''' same thread, or ReleaseMutex throws.
        ''' </summary>
        Public fileMutex As Threading.Mutex

        'Internal
        Public filename As String
        Public localfilename As String
        Public filepath As String

        ''' <summary>
        ''' UInt32 limits the size to 4,294,967,295 bytes.
        ''' </summary>
        Public filesize As UInt32

        Public sending As Boolean
        Public recieving As Boolean

        Public aborted As Boolean

        Public transferAccepted As Boolean
        Public firmwareUpdating As Boolean
        Public fwUpdateCompatibilityMode As Boolean

        Public targetDevice As Byte


        'Datos de recepción
        Public lastReceived As UInt16

        'Datos de emisión
        Public lastBuilt As UInt16
        ''' <summary>
        ''' The UInt16 counters stop at 65535, and with VB's default overflow checking, arithmetic
        ''' past that raises OverflowException instead of wrapping.
        ''' </summary>
        Public currSending As UInt16
        Public nFrames As UInt16
        Public timeout As UInt16

        ''' <summary>
        ''' The FileStream keeps its OS file handle until closed, and closing it through any copy of
        ''' this structure closes it for every copy.
        ''' </summary>
        Public fs As FileStream
        ''' <summary>
        ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so its handler can run at
        ''' the same time as other code reading these fields.
        ''' </summary>
        Public timer As System.Timers.Timer
        Public progress As Byte

        'Precarga
        Public startTime As Date
        Public isAudioFile As Boolean
        Public audioFileName As String
        Public audioFileDesc As String
        ''' <summary>
        ''' The array is a reference, so every copy of the structure writes into the same frame
        ''' buffer.
        ''' </summary>
        Public frame() As Byte

        Public retries As Byte

        'Funciones especiales
        Public acsiUpdateAddrs() As Byte
        Public acsiUpdateFileName As String

        Public internalOpCode As FILE_INTERNAL_OP_CODE

    End Structure
    ''' <summary>
    ''' Carries only flags, elapsed time, progress and the remote name, so code outside the class
    ''' gets a snapshot with no handle objects.
    ''' </summary>
    Public Structure sUDP_FILE_TRANSFER_INFO
        Public sending As Boolean
        Public recieving As Boolean
        Public elapsedTime As TimeSpan
        Public progress As Byte
        Public remoteFileName As String
    End Structure
    Private Structure stFIRMWARE_UPDATE_CONTROL
        Public working As Boolean
        Public retries As Int32
        Public sendfile As Boolean
        Public filename As String
        Public dtLast As Date
    End Structure

    ''' <summary>
    ''' After deserialization, only the entry point and the enable flags keep their values, and
    ''' every value and status field starts at its default.
    ''' </summary>
    <Serializable()> Public Structure stNEO240EN_ECI_INPUTS
        Public generalEciEntryPoint As UInt16
        Public generalEnable As Boolean
        Public generalFltEnable As Boolean

        Public zonalEnable() As Boolean
        Public zonalFltEnable() As Boolean

        <NonSerialized()> Public RST_value As Boolean
        <NonSerialized()> Public RST_status As Byte
        <NonSerialized()> Public EMG_value As Boolean
        <NonSerialized()> Public EMG_status As Byte

        ''' <summary>
        ''' These arrays come back as Nothing rather than empty after deserialization, so they need
        ''' allocating before indexing.
        ''' </summary>
        <NonSerialized()> Public Zx_values() As Boolean
        <NonSerialized()> Public Zx_status() As Byte
    End Structure
    ''' <summary>
    ''' No field is NonSerialized, so all seven booleans persist.
    ''' </summary>
    <Serializable()> Public Structure stNEO240EN_ISL_CHANNEL
        Public manualCtrl As Boolean

        Public spare_sys As Boolean
        Public lineA_sys As Boolean
        Public lineB_sys As Boolean

        Public spare_cur As Boolean
        Public lineA_cur As Boolean
        Public lineB_cur As Boolean
    End Structure
    Public Structure stNEO240EN_PLAYER_SLOT
        Public status As PLAYER_SLOT_STATUS
        Public remainigRep As Byte
        ''' <summary>
        ''' SByte allows values from -128 to 127.
        ''' </summary>
        Public msgId As SByte
        Public msgLen As TimeSpan
        Public activeEventId As Byte
    End Structure
    ''' <summary>
    ''' Arrays of serializable structures serialize element by element, including each element's own
    ''' triggers and actions arrays.
    ''' </summary>
    <Serializable()> Public Structure stIO_PINS
        Public gpio() As stIO_PIN_STATUS
        Public eciZ() As stIO_PIN_STATUS
        Public eciG As stIO_PIN_STATUS
        Public ov() As stOVERRIDE_PIN_STATUS
        Public eol() As sEOL
    End Structure
    <Serializable()> Public Structure stIO_PIN_STATUS
        Public dirOutput As Boolean
        Public currValue As Boolean

        Public inUseByEvents As Boolean
        Public triggers() As Byte
        Public actions() As Byte

        Public activationValue As Boolean
    End Structure
    <Serializable()> Public Structure stOVERRIDE_PIN_STATUS
        Public dirOutput As Boolean
        Public currValue As Boolean

        Public inUseByEvents As Boolean
        Public triggers() As Byte
        Public actions() As Byte

        Public activationValue As Boolean

        Public zoneId As UInt16 'El número de la zona que levanta el Mic Override
    End Structure
    ''' <summary>
    ''' The supervision switches persist, while the error flags, batteryMode and last_readback
    ''' reset, leaving last_readback.timestamp at DateTime.MinValue.
    ''' </summary>
    <Serializable()> _
    Public Structure stPOWER_CONFIG
        Public main_supervision As Boolean
        Public batt_supervision As Boolean
        Public chg_supervision As Boolean
        <NonSerialized()> Public main_error As Boolean
        <NonSerialized()> Public batt_error As Boolean
        <NonSerialized()> Public chg_error As Boolean
        <NonSerialized()> Public batteryMode As Boolean
        <NonSerialized()> Public last_readback As stEPS_LAST_READBACK
    End Structure
#Region "Supervision"
    ''' <summary>
    ''' Only chEnable, lineZmeasEnable, the two z tolerances and zNominal persist, and every
    ''' threshold and hardware limit returns as zero.
    ''' </summary>
    <Serializable()> Public Structure stAMP_SUPERVISION_CONFIG
        Public chEnable() As Boolean
        Public lineZmeasEnable() As Boolean
        <NonSerialized()> Public gainTestTolerance As Byte
        <NonSerialized()> Public minAccuracyLevel As Byte
        ''' <summary>
        ''' SByte lets this level be negative, from -128 to 127.
        ''' </summary>
        <NonSerialized()> Public minSignalLevel As SByte

        <NonSerialized()> Public tLoThreshold As Byte
        <NonSerialized()> Public tHiThreshold As Byte
        <NonSerialized()> Public tErrorThreshold As Byte

        <NonSerialized()> Public vLoThreshold As UInt16
        <NonSerialized()> Public vHiThreshold As UInt16
        <NonSerialized()> Public iLoThreshold As UInt16
        <NonSerialized()> Public iHiThreshold As UInt16
        Public zUpperTolerance As UInt16
        Public zLowerTolerance As UInt16
        <NonSerialized()> Public zHWMax As UInt16
        <NonSerialized()> Public zHWMin As UInt16
        Public zNominal() As UInt16
    End Structure
    <Serializable()> Public Structure stSUPERVISION_DATA
        Public amp() As stSUPERVISION_AMP_DATA
        Public ch() As stSUPERVISION_CH_DATA
    End Structure
    <Serializable()> Public Structure stSUPERVISION_AMP_DATA
        Public temp As Single
        Public readyA As Single
        Public readyB As Single
        Public overload As Single
    End Structure
    <Serializable()> Public Structure stSUPERVISION_CH_DATA
        Public vSense As Single
        Public iSense As Single
        Public zSense As Single
        Public dspOut As Single
        Public ampOut As Single
        Public currGain As Single

        Public vSense_mean As Single
        Public iSense_mean As Single
        Public zSense_mean As Single
        Public dspOut_mean As Single
        Public ampOut_mean As Single
        Public currGain_mean As Single

        Public statusFlags As UInt16 'bit: ALERT, FAULT, OVERLOAD, ZHW_FAULT, POWER_FAIL, ZHC_FAIL, CONROL_ERROR
        Public accuracy As Single
    End Structure

    <Serializable()> Public Structure stEPS_LAST_READBACK
        Public mainNC As Boolean
        Public mainNO As Boolean
        Public battNC As Boolean
        Public battNO As Boolean
        Public chgNC As Boolean
        Public chgNO As Boolean
        Public timestamp As DateTime
    End Structure
#End Region
    ''' <summary>
    ''' Unlike a Mutex, a Semaphore has no owning thread, so any thread may release it, and
    ''' releasing beyond its maximum count throws SemaphoreFullException.
    ''' </summary>
    Private Structure stZM_EXTRA_INFO_CONTROL
        Public semaphore As Semaphore
        Public changes2send As Boolean
        Public sending As Boolean
        Public sentOK As Boolean
        Public sendError As Boolean
        Public fileName As String
        Public lastChangeTimestamp As DateTime

        Public removedSources() As UInt16
        Public removedOutputs() As UInt16
        Public removedZones() As UInt16

        Public newSourcesInfoId() As UInt16
        Public newSourcesInfoName() As String
        Public newSourcesInfoDesc() As String
    End Structure

#End Region

#Region "Delegates"
    ''' <summary>
    ''' Being Private, these delegate types can only be used inside NEO240EN, and only the denied
    ''' handler receives a reason.
    ''' </summary>
    Private Delegate Sub udp_file_transfer_abortedEventHandler()
    Private Delegate Sub udp_file_transfer_deniedEventHandler(ByVal reason As UDP_TRANSFER_DENIED_REASONS)
    Private Delegate Sub udp_file_transfer_errorEventHandler()
    Private Delegate Sub udp_file_transfer_okEventHandler()
    Private Delegate Sub unplug_to_finish_fw_updateEventHandler()
#End Region

End Class
