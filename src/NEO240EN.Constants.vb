' Collects the constants and a few instance fields that the partial NEO240EN class works from. The
' constants cover device type names paired with byte codes, size limits, timing periods, UDP
' command codes, event-manager trigger letters and flag bits, and audio-file size limits. Command
' codes sit in numeric bands by name prefix: GET from 20001, SET from 30000, UDP_FILE from 40000
' and NOTIFY from 50001, all within UInt16. Several groups are tied together: the file opcode enum
' takes its values from the file command constants, the trigger letter strings are built from the
' trigger type characters, and the KB and byte sizes come from multiplying by 1024. Fields marked
' NonSerialized come back at their type defaults after deserialization, while the unmarked fields
' are stored and restored with the object.
Imports MELDAREL.Tools

''' <summary>
''' Librería de comandos de diagnosticos para el NEO 2x40
''' </summary>
''' <remarks></remarks>

<Serializable()> Partial Public Class NEO240EN

#Region "  Class Events"


#End Region

#Region "Constantes de la Tabla de comandos UDP del NEO240EN"

    ''' <summary>
    ''' The two ADAU direction codes are 1 and 2, so neither one equals the Byte default of 0, and a
    ''' field that was never set can be told apart from both directions.
    ''' </summary>
    Public Const ADAU_IN As Byte = 1
    Public Const ADAU_OUT As Byte = 2


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Tipos de dispositivos NEO gestionados

    Public Const DEVICE_NEO_MASTER_TYPE As String = "neomaster"
    ''' <summary>
    ''' Each device type string is paired with a byte code on the line after it, from 1 for the
    ''' master to 4 for fpmic. Change a name and its code together so that both keep naming the same
    ''' device type.
    ''' </summary>
    Public Const DEVICE_NEO_MASTER_TYPE_CODE As Byte = 1

    Public Const DEVICE_NEO_EXTENSION_TYPE As String = "neoextension"
    Public Const DEVICE_NEO_EXTENSION_TYPE_CODE As Byte = 2

    Public Const DEVICE_MPS8Z_TYPE As String = "mps8z"
    Public Const DEVICE_MPS8Z_TYPE_CODE As Byte = 3

    Public Const DEVICE_FPMIC_TYPE As String = "fpmic"
    Public Const DEVICE_FPMIC_TYPE_CODE As Byte = 4
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


    Private Const DEFAULT_WORKING_DIRECTORY As String = "work"

    ''' <summary>
    ''' With 5 against 200, the fast period is one fortieth of the normal one, so moving from one to
    ''' the other changes the tick rate by a factor of forty.
    ''' </summary>
    Private Const TIMER_PERIOD_FAST As Integer = 5
    Private Const TIMER_PERIOD_NORMAL As Integer = 200

    Private Const UDP_FILE_TIMER_PERIOD As Integer = 10     'Tick para el temporizador que checkea la tx/rx de ficheros
    ''' <summary>
    ''' "temp.tmp" is 8 characters long, which fits within FILE_NAME_NEO_MAX_LEN (12).
    ''' </summary>
    Private Const UDP_FILE_TEMP_FILENAME_BASE As String = "temp.tmp"
    ''' <summary>
    ''' Counted down by one on each UDP_FILE_TIMER_PERIOD tick, so 1000 ticks of 10 ms is about 10 s.
    ''' </summary>
    Private Const UDP_FILE_TIMEOUT As Integer = 1000          'Timeout

    ''' <summary>
    ''' A 200 ms period gives five vumeter reads per second. The SIME period on the next line is
    ''' 1000 ms, which gives one read per second, a fifth of the normal rate.
    ''' </summary>
    Private Const VUM_READ_PERIOD As Integer = 200                  'Periodo en ms para leer los vumeters
    Private Const VUM_READ_PERIOD_FROM_SIME As Integer = 1000       'Periodo en ms para leer los vumeters cuando son requeridatos desde SIME (automáticamente)

    ''' <summary>
    ''' TIMEOUT and MAX_PING_RETRIES are both 100, but they count different things: one is a wait
    ''' and the other is a number of attempts, so changing one does not imply changing the other.
    ''' </summary>
    Private Const TIMEOUT As Integer = 100                  'Timeout para las respuestas
    ''' <summary>
    ''' The SIME retry limit on the next line is 10, a tenth of this count, so requests made from
    ''' SIME give up after far fewer failed pings.
    ''' </summary>
    Private Const MAX_PING_RETRIES As Integer = 100          'Número máximo de PING si se produce TIMEOUT
    Private Const MAX_PING_RETRIES_FROM_SIME As Integer = 10


#Region "Constantes comunes con NEO440"

    ''' <summary>
    ''' MAX_NAME_LEN (32) is one more than MAX_AUDIO_RECORD_NAME_LEN and EM_MAX_NAME_LENGTH (both
    ''' 31). MAX_DESC_LEN (64) is one more than EM_MAX_DESC_LENGTH (63) and well above
    ''' MAX_AUDIO_RECORD_DESC_LEN (31). Text that fits one of these limits can therefore exceed
    ''' another, so check each kind of object against its own constant.
    ''' </summary>
    Public Const MAX_NAME_LEN As Short = 32
    Public Const MAX_DESC_LEN As Short = 64
    Public Const MAX_AUDIO_RECORD_NAME_LEN As Short = 31
    Public Const MAX_AUDIO_RECORD_DESC_LEN As Short = 31
    ''' <summary>
    ''' VCC info text has the same 64 limit as MAX_DESC_LEN and ACSI_MAX_DESC_LEN.
    ''' </summary>
    Public Const MAX_VCC_INFO_LEN As Short = 64

    ''' <summary>
    ''' Número máximo de dispositivos ACSI que acepta el NEO
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ACSI_MAX_DEVICES As UShort = 8

    ''' <summary>
    ''' Número máximo de tarjetas físicas instalables a los buses físicos ACSI y SERIAL
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ACSI_MAX_BOARDS As UShort = 9

    ''' <summary>
    ''' Número máximo de botones por tarjeta ACSI
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ACSI_BTN_PER_BOARD As UShort = 8

    ''' <summary>
    ''' Máximo número de zonas por botón ACSI
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ACSI_MAX_ZONES_PER_BTN As UShort = 8

    ''' <summary>
    ''' Longitud máxima descriptor de dispositivos ACSI
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ACSI_MAX_DESC_LEN As UShort = 64

    ''' <summary>
    ''' The ACSI limits above multiply out to 9 boards × 8 buttons = 72 buttons, with at most 72 × 8
    ''' = 576 button-to-zone assignments. The file name "acsi.bin" is 8 characters, within
    ''' FILE_NAME_NEO_MAX_LEN.
    ''' </summary>
    Private Const ACSI_CONFIG_FILENAME As String = "acsi.bin"

    ''' <summary>
    ''' Keep this magic number and the version on the next line together with ACSI_CONFIG_FILENAME.
    ''' The event-manager set further down uses &amp;H4321 and version 7, so neither set matches the
    ''' other.
    ''' </summary>
    Private Const ACSI_CONFIG_MAGIC_NUMBER As UShort = &H1234
    Private Const ACSI_CONFIG_PARAMETER_VERSION As UShort = 4


    Public Const ZONE_MANAGER_FIRST_SOURCE_COBRANET As Integer = 9

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Rango de las bundles de cobranet
    Public Const COBRANET_BUNDLE_MIN_VALUE As Integer = 1

    ''' <summary>
    ''' Bundle channels run from 1 to 8 inclusive. A channel number is in range only when it is at
    ''' least COBRANET_BUNDLE_CH_MIN_VALUE and at most COBRANET_BUNDLE_CH_MAX_VALUE, so 0 is out of
    ''' range, just as it is for bundles, whose minimum is also 1.
    ''' </summary>
    Public Const COBRANET_BUNDLE_CH_MIN_VALUE As Integer = 1
    Public Const COBRANET_BUNDLE_CH_MAX_VALUE As Integer = 8

    ''' <summary>
    ''' The default broadcast bundle, 100, is above COBRANET_BUNDLE_MIN_VALUE (1).
    ''' </summary>
    Public Const COBRANET_BUNDLE_BROADCAST_DEFAULT As Integer = 100

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Valores de VLANs
    Public Const VLAN_MIN_ID As UShort = 1
    ''' <summary>
    ''' VLAN IDs from 1 to 4095 inclusive fit in 12 bits, since 4095 is &amp;HFFF. An ID of 0 is
    ''' below VLAN_MIN_ID and so out of range.
    ''' </summary>
    Public Const VLAN_MAX_ID As UShort = 4095

    ''' <summary>
    ''' The data and audio defaults, 1 and 2, both lie within VLAN_MIN_ID..VLAN_MAX_ID and differ
    ''' from each other.
    ''' </summary>
    Public Const VLAN_DATOS_DEFAULT As UShort = 1
    Public Const VLAN_AUDIO_DEFAULT As UShort = 2

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Máximo y mínimo ganancia en las entradas de prioridad
    Public Const PRIO_IN_MIN_VOL As SByte = -100
    ''' <summary>
    ''' Priority input gain spans -100 to +12, which is 113 whole steps. Both ends fit in SByte,
    ''' whose range is -128 to 127.
    ''' </summary>
    Public Const PRIO_IN_MAX_VOL As SByte = 12

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Definiciones con FLEXNET
    Public Const FLEXNET_MAX_SLAVES As UShort = 127
    ''' <summary>
    ''' MAX_SYSTEM_ECI_INPUTS and ZM_MAX_ZONES_COUNT are both 1024. FLEXNET_MAX_SLAVES is 127, the
    ''' largest value that fits in 7 bits.
    ''' </summary>
    Public Const MAX_SYSTEM_ECI_INPUTS As UShort = 1024

#End Region

    ''' <summary>
    ''' Both import file names here are 11 characters long, the longest fixed names in this class,
    ''' and still fit within FILE_NAME_NEO_MAX_LEN (12).
    ''' </summary>
    Private Const NEO_FLEX_IMPORT_FILENAME As String = "fleximp.bin"
    Private Const ZM_EXTRA_INFO_IMPORT_FILENAME As String = "_zminfo.txt"

    ''' <summary>
    ''' The zone limit of 1024 is the same as MAX_SYSTEM_ECI_INPUTS.
    ''' </summary>
    Public Const ZM_MAX_ZONES_COUNT As UShort = 1024

    ''' <summary>
    ''' -101 is one below PRIO_IN_MIN_VOL (-100). It therefore lies just outside the -100..12 gain
    ''' range and cannot be mistaken for a gain value inside it.
    ''' </summary>
    Private Const ZM_VA_VOLUME_DISABLED As SByte = -101

#End Region


#Region "Variables locales del NEO240EN"

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so its handler can run at the
    ''' same time as the caller's thread and as the thread held in Hebra.
    ''' </summary>
    Private tmrPingUnicast As Timers.Timer
    Private Hebra As System.Threading.Thread


    ''' <summary>
    ''' supervisionData has no NonSerialized attribute, so unlike the marked fields below it is
    ''' written out and restored together with the object.
    ''' </summary>
    Private supervisionData As stSUPERVISION_DATA



    ''' <summary>
    ''' The Date.Now initializer runs only when an instance is constructed. Because this field is
    ''' NonSerialized, a deserialized instance holds DateTime's default value instead, so any time
    ''' measured since that value looks very large.
    ''' </summary>
    <NonSerialized()> Private NEO240EN_LAST_SET_COMMAND_SENT As DateTime = Date.Now
    ''' <summary>
    ''' This field is also NonSerialized, so it is False after deserialization whatever it held
    ''' before.
    ''' </summary>
    <NonSerialized()> Private NEO240EN_ENABLE_PARAM_UPDATER As Boolean



    'Vble en la que se guardará la estructura de comando NEO240EN actualmente en proceso. Las diferentes
    'hebras del programa comprobarán el estado de esta estructura para conocer si el NEO está ocupado pues
    'ya está recibiendo otro comando

    Private NEO_IP As String
    ''' <summary>
    ''' NEO_IP and NEO_Port are serialized with the object, so a restored instance keeps the address
    ''' and port it had before.
    ''' </summary>
    Private NEO_Port As Integer


    ''' <summary>
    ''' Like the fields above, this structure returns at its default value after
    ''' deserialization.
    ''' </summary>
    <NonSerialized()> Private serial_selftest_result As sNEO240EN_SERIAL485_SELFTEST_RESULT


    'El .net framework define CultureInfo en el espacio System.Globalization.

#End Region

#Region "Declaraciones del Mutex"

#End Region

#Region "Tipos de UDP"

    ''' <summary>
    ''' There are five request kinds, numbered 1 to 5. The command tables below use matching name
    ''' prefixes in separate numeric bands: GET from 20001, SET from 30000, UDP_FILE from 40000 and
    ''' NOTIFY from 50001.
    ''' </summary>
    Private Const UDP_GET As Integer = 1
    Private Const UDP_SET As Integer = 2
    Private Const UDP_FILE As Integer = 3
    Private Const UDP_FLEXNET As Integer = 4
    Private Const UDP_NOTIFY As Integer = 5

    ''' <summary>
    ''' Every reply's payload starts at byte 8.
    ''' </summary>
    Private Const NEO240EN_COMMAND_HEADER_SIZE As Integer = 8

    ''' <summary>
    ''' BIT_n is 2 to the power n, so BIT_3 is 8 and BIT_9 is 512. A value has bit 3 set when (value
    ''' And BIT_3) &lt;&gt; 0, and several bits combine with Or, for example BIT_0 Or BIT_2 = 5.
    ''' </summary>
    Private Const BIT_0 As Integer = 1 << 0
    Private Const BIT_1 As Integer = 1 << 1
    Private Const BIT_2 As Integer = 1 << 2
    Private Const BIT_3 As Integer = 1 << 3
    Private Const BIT_4 As Integer = 1 << 4
    Private Const BIT_5 As Integer = 1 << 5
    Private Const BIT_6 As Integer = 1 << 6
    Private Const BIT_7 As Integer = 1 << 7
    Private Const BIT_8 As Integer = 1 << 8
    Private Const BIT_9 As Integer = 1 << 9

    ''' <summary>
    ''' ETX firmware versions as etxFwVer holds them: 1.20 is 120.
    ''' </summary>
    Private Enum FW_VER As Integer
        ''' <summary>
        ''' Enum members compare as integers. A test such as &gt;= FW_1_21 is true for 121 and 125
        ''' but false for 120.
        ''' </summary>
        FW_1_20 = 120
        FW_1_21 = 121
        FW_1_25 = 125
    End Enum

#End Region

#Region "Tabla de comandos UDP del NEO240EN"

    ''' <summary>
    ''' SET codes run from 30000 to 30195 with no gaps, each one higher than the one before. A new
    ''' code has to be unique, and the next unused value in this run is 30196.
    ''' </summary>
    Private Const NEO240EN_COMMAND_SET_VOLUME As UInt16 = 30000
    Private Const NEO240EN_COMMAND_SET_EQ_BAR As UInt16 = 30001
    Private Const NEO240EN_COMMAND_SET_EQ_ENABLE As UInt16 = 30002
    Private Const NEO240EN_COMMAND_SET_AVC As UInt16 = 30003
    Private Const NEO240EN_COMMAND_SET_HARD_CLIP As UInt16 = 30004
    Private Const NEO240EN_COMMAND_SET_LOUDNESS As UInt16 = 30005
    Private Const NEO240EN_COMMAND_SET_LIMITER As UInt16 = 30006
    Private Const NEO240EN_COMMAND_SET_TONE_GEN As UInt16 = 30007
    Private Const NEO240EN_COMMAND_SET_FILTER As UInt16 = 30008
    Private Const NEO240EN_COMMAND_SET_TONE_MIXER As UInt16 = 30009
    Private Const NEO240EN_COMMAND_SET_MATRIX As UInt16 = 30010
    Private Const NEO240EN_COMMAND_SET_MONITOR_OUT As UInt16 = 30011
    Private Const NEO240EN_COMMAND_SET_RECORD_OUT As UInt16 = 30012
    Private Const NEO240EN_COMMAND_SET_PRIO_IN_CONFIG As UInt16 = 30013
    Private Const NEO240EN_COMMAND_SET_LINEAR_GAIN As UInt16 = 30014
    Private Const NEO240EN_COMMAND_SET_PRIONET_TX_SOURCE As UInt16 = 30015
    Private Const NEO240EN_COMMAND_SET_PRIO_ACTIVATE As UInt16 = 30016
    Private Const NEO240EN_COMMAND_SET_TONE_DET As UInt16 = 30017
    Private Const NEO240EN_COMMAND_SET_COBRANET_BUNDLE As UInt16 = 30018
    Private Const NEO240EN_COMMAND_SET_COBRANET_SUBMAP As UInt16 = 30019
    Private Const NEO240EN_COMMAND_SET_SAVE_PRESET As UInt16 = 30020
    Private Const NEO240EN_COMMAND_SET_LOAD_PRESET As UInt16 = 30021
    Private Const NEO240EN_COMMAND_SET_RESET As UInt16 = 30022
    Private Const NEO240EN_COMMAND_SET_GPIO_PRESET As UInt16 = 30023
    Private Const NEO240EN_COMMAND_SET_CLEAR_LOG As UInt16 = 30024
    Private Const NEO240EN_COMMAND_SET_TIME As UInt16 = 30025
    Private Const NEO240EN_COMMAND_SET_GPIO_PIN_CONFIG As UInt16 = 30026

    Private Const NEO240EN_COMMAND_SET_MUTE As UInt16 = 30027
    Private Const NEO240EN_COMMAND_SET_MAN_24_V As UInt16 = 30028

    Private Const NEO240EN_COMMAND_SET_ETHERNET_CONFIG As UInt16 = 30029
    ''' <summary>
    ''' The firmware update codes are separate per target: ETX is 30030, PIC is 30031, NEO is 30099
    ''' and ACSI is 30138. The ACSI target also has its own remove and cancel codes, 30139 and
    ''' 30140.
    ''' </summary>
    Private Const NEO240EN_COMMAND_SET_ETX_FIRMWARE_UPDATE As UInt16 = 30030
    Private Const NEO240EN_COMMAND_SET_PIC_FIRMWARE_UPDATE As UInt16 = 30031
    Private Const NEO240EN_COMMAND_SET_COPY_FILE_2_SD_PIC As UInt16 = 30032

    Private Const NEO240EN_COMMAND_SET_NOISE_TYPE As UInt16 = 30033
    Private Const NEO240EN_COMMAND_SET_NOISE_CH_MUTE As UInt16 = 30034

    Private Const NEO240EN_COMMAND_SET_ADD_ACSI_DEVICE As UInt16 = 30035
    Private Const NEO240EN_COMMAND_SET_REMOVE_ACSI_DEVICE As UInt16 = 30036

    Private Const NEO240EN_COMMAND_SET_ZONE_REMOVE_ALL_CH As UInt16 = 30037
    Private Const NEO240EN_COMMAND_SET_ADD_CH_TO_ZONE As UInt16 = 30038

    Private Const NEO240EN_COMMAND_SET_KEY As UInt16 = 30039

    Private Const NEO240EN_COMMAND_SET_ZONE_DISARM As UInt16 = 30040

    Private Const NEO240EN_COMMAND_SET_BACKUP_CHANNEL As UInt16 = 30041
    Private Const NEO240EN_COMMAND_SET_ORDER_CALIBRATION As UInt16 = 30042

    Private Const NEO240EN_COMMAND_SET_ZONE_GAIN As UInt16 = 30043
    Private Const NEO240EN_COMMAND_SET_ZONE_ROUTE As UInt16 = 30044
    Private Const NEO240EN_COMMAND_SET_ZONE_MUTE As UInt16 = 30045
    Private Const NEO240EN_COMMAND_SET_ZONE_REMOVE_CH As UInt16 = 30046
    Private Const NEO240EN_COMMAND_SET_ZONE_ADD As UInt16 = 30047
    Private Const NEO240EN_COMMAND_SET_ZONE_DELETE As UInt16 = 30048
    Private Const NEO240EN_COMMAND_SET_ZONE_DELETE_ALL As UInt16 = 30049

    Private Const NEO240EN_COMMAND_SET_ECI_GENERAL_ENABLE As UInt16 = 30050
    Private Const NEO240EN_COMMAND_SET_ECI_ZONAL_ENABLE As UInt16 = 30051
    Private Const NEO240EN_COMMAND_SET_ECI_GENERAL_FLT_ENABLE As UInt16 = 30052
    Private Const NEO240EN_COMMAND_SET_ECI_ZONAL_FLT_ENABLE As UInt16 = 30053

    Private Const NEO240EN_COMMAND_SET_SERIAL_NUM As UInt16 = 30054
    Private Const NEO240EN_COMMAND_SET_PLACE As UInt16 = 30055
    Private Const NEO240EN_COMMAND_SET_MAC As UInt16 = 30056

    Private Const NEO240EN_COMMAND_SET_PASS_L2_ENABLE As UInt16 = 30057
    Private Const NEO240EN_COMMAND_SET_PASS_L3_ENABLE As UInt16 = 30058
    Private Const NEO240EN_COMMAND_SET_PASS_L2 As UInt16 = 30059
    Private Const NEO240EN_COMMAND_SET_PASS_L3 As UInt16 = 30060

    Private Const NEO240EN_COMMAND_SET_RELOAD_EXTRA_INFO As UInt16 = 30061

    Private Const NEO240EN_COMMAND_SET_LINE_SUPERVISION As UInt16 = 30062

    Private Const NEO240EN_COMMAND_SET_LS_TONE_VOLUME As UInt16 = 30063
    Private Const NEO240EN_COMMAND_SET_LS_TONE_FREQ As UInt16 = 30064
    Private Const NEO240EN_COMMAND_SET_LS_TONE_DURATION As UInt16 = 30065
    Private Const NEO240EN_COMMAND_SET_LS_TEST_PERIOD As UInt16 = 30066

    Private Const NEO240EN_COMMAND_SET_LS_SET_DEFAULT_CONFIG As UInt16 = 30067

    'Event Manager
    Private Const NEO240EN_COMMAND_SET_ADD_TRIGGER As UInt16 = 30068
    Private Const NEO240EN_COMMAND_SET_CLEAR_TRIGGER As UInt16 = 30069

    Private Const NEO240EN_COMMAND_SET_ADD_CONDITION As UInt16 = 30070
    Private Const NEO240EN_COMMAND_SET_CLEAR_CONDITION As UInt16 = 30071

    Private Const NEO240EN_COMMAND_SET_ADD_ACTION As UInt16 = 30072
    Private Const NEO240EN_COMMAND_SET_CLEAR_ACTION As UInt16 = 30073

    Private Const NEO240EN_COMMAND_SET_ADD_EVENT As UInt16 = 30074
    Private Const NEO240EN_COMMAND_SET_CLEAR_EVENT As UInt16 = 30075

    Private Const NEO240EN_COMMAND_SET_POWER_CREATE_CSV As UInt16 = 30076
    Private Const NEO240EN_COMMAND_SET_AC_SUPERVISION_STOP As UInt16 = 30077

    Private Const NEO240EN_COMMAND_SET_CLEAR_ALL_TRIGGERS As UInt16 = 30078
    Private Const NEO240EN_COMMAND_SET_CLEAR_ALL_CONDITIONS As UInt16 = 30079
    Private Const NEO240EN_COMMAND_SET_CLEAR_ALL_ACTIONS As UInt16 = 30080
    Private Const NEO240EN_COMMAND_SET_CLEAR_ALL_EVENTS As UInt16 = 30081

    Private Const NEO240EN_COMMAND_SET_SAVE_EVENTS_CONFIG As UInt16 = 30082
    Private Const NEO240EN_COMMAND_SET_RESTORE_EVENTS_CONFIG As UInt16 = 30083

    Private Const NEO240EN_COMMAND_SET_AUDIO_RECORD_INFO As UInt16 = 30084
    Private Const NEO240EN_COMMAND_SET_CLEAR_AUDIO_RECORD_INFO As UInt16 = 30085
    Private Const NEO240EN_COMMAND_SET_CLEAR_AUDIO_RECORD_FILE As UInt16 = 30086
    Private Const NEO240EN_COMMAND_SET_ADD_AUDIO_RECORD_FILE As UInt16 = 30087
    Private Const NEO240EN_COMMAND_SET_AUDIO_RECORD_FILE_AS_EMG As UInt16 = 30088
    Private Const NEO240EN_COMMAND_SET_AUDIO_RECORD_FILE_AS_ALM As UInt16 = 30089
    Private Const NEO240EN_COMMAND_SET_AUDIO_RECORD_PLAY As UInt16 = 30090

    ''' <summary>
    ''' The RS-232 and RS-485 variants come in pairs with consecutive codes: mode is 30091/30092,
    ''' config is 30093/30094 and send is 30095/30096. In each pair the 232 code is always the lower
    ''' one.
    ''' </summary>
    Private Const NEO240EN_COMMAND_SET_ETX_SERIAL_MODE_232 As UInt16 = 30091
    Private Const NEO240EN_COMMAND_SET_ETX_SERIAL_MODE_485 As UInt16 = 30092
    Private Const NEO240EN_COMMAND_SET_ETX_SERIAL_CONFIG_232 As UInt16 = 30093
    Private Const NEO240EN_COMMAND_SET_ETX_SERIAL_CONFIG_485 As UInt16 = 30094
    Private Const NEO240EN_COMMAND_SET_ETX_SERIAL_SEND_232 As UInt16 = 30095
    Private Const NEO240EN_COMMAND_SET_ETX_SERIAL_SEND_485 As UInt16 = 30096

    Private Const NEO240EN_COMMAND_SET_LAUNCH_EVENT As UInt16 = 30097
    Private Const NEO240EN_COMMAND_SET_KILL_EVENT As UInt16 = 30098

    Private Const NEO240EN_COMMAND_SET_NEO_FIRMWARE_UPDATE As UInt16 = 30099

    Private Const NEO240EN_COMMAND_SET_PRESET_REMOVE As UInt16 = 30100

    Private Const NEO240EN_COMMAND_SET_AMP_CH_SUPERVISION_ENABLE As UInt16 = 30101
    Private Const NEO240EN_COMMAND_SET_AMP_TEMPERATURE_THRESHOLDS As UInt16 = 30102
    Private Const NEO240EN_COMMAND_SET_AMP_SUPERVISION_PARAMETERS As UInt16 = 30103

    Private Const NEO240EN_COMMAND_SET_EVENT_ENABLE As UInt16 = 30104
    Private Const NEO240EN_COMMAND_SET_CONDITION_ENABLE As UInt16 = 30105

    Private Const NEO240EN_COMMAND_SET_EDIT_TRIGGER As UInt16 = 30106
    Private Const NEO240EN_COMMAND_SET_EDIT_CONDITION As UInt16 = 30107
    Private Const NEO240EN_COMMAND_SET_EDIT_ACTION As UInt16 = 30108
    Private Const NEO240EN_COMMAND_SET_EDIT_EVENT As UInt16 = 30109

    Private Const NEO240EN_COMMAND_SET_WRITE_ADAU_REGISTER As UInt16 = 30110

    Private Const NEO240EN_COMMAND_SET_LINEAR_GAIN_ADVANCED As UInt16 = 30111

    Private Const NEO240EN_COMMAND_SET_POWER_SUPERVISION_ENABLE As UInt16 = 30112

    Private Const NEO240EN_COMMAND_SET_EVENTS_FACTORY_RESET As UInt16 = 30113

    Private Const NEO240EN_COMMAND_SET_OUTPUT_VOL As UInt16 = 30114
    Private Const NEO240EN_COMMAND_SET_OUTPUT_MUTE As UInt16 = 30115
    Private Const NEO240EN_COMMAND_SET_OUTPUT_LOUDNESS As UInt16 = 30116
    Private Const NEO240EN_COMMAND_SET_OUTPUT_EQUALIZER As UInt16 = 30117

    Private Const NEO240EN_COMMAND_SET_SOURCE_VOL As UInt16 = 30118
    Private Const NEO240EN_COMMAND_SET_SOURCE_MUTE As UInt16 = 30119
    Private Const NEO240EN_COMMAND_SET_SOURCE_ENHANCER As UInt16 = 30120
    Private Const NEO240EN_COMMAND_SET_SOURCE_EQUALIZER As UInt16 = 30121
    Private Const NEO240EN_COMMAND_SET_SOURCE_EXTRA_INFO As UInt16 = 30122

    Private Const NEO240EN_COMMAND_SET_OUTPUT_EXTRA_INFO As UInt16 = 30123
    Private Const NEO240EN_COMMAND_SET_ZONE_EXTRA_INFO As UInt16 = 30124

    Private Const NEO240EN_COMMAND_SET_CHANNEL_AS_BACKUP As UInt16 = 30125
    Private Const NEO240EN_COMMAND_SET_ZM_FACTORY_RESET As UInt16 = 30126

    Private Const NEO240EN_COMMAND_SET_ACSI_BOARD_CONFIG As UInt16 = 30127
    Private Const NEO240EN_COMMAND_SET_ACSI_DEFAULT_CFG As UInt16 = 30128
    Private Const NEO240EN_COMMAND_SET_ACSI_DEVICE_DESC As UInt16 = 30129

    Private Const NEO240EN_COMMAND_SET_OVERRIDE_ZONE As UInt16 = 30130
    Private Const NEO240EN_COMMAND_SET_FORCE_FAILURE_ON_AMPLIF As UInt16 = 30131

    Private Const NEO240EN_COMMAND_SET_RESET_ETX As UInt16 = 30132
    Private Const NEO240EN_COMMAND_SET_RESET_FRONTAL As UInt16 = 30133

    Private Const NEO240EN_COMMAND_SET_AUDIO_RECORD_STOP As UInt16 = 30134

    Private Const NEO240EN_COMMAND_SET_EXTRA_FEATURE As UInt16 = 30135

    Private Const NEO240EN_COMMAND_SET_NOMINAL_IMPEDANCE As UInt16 = 30136

    Private Const NEO240EN_COMMAND_SET_LS_FAKE_ACT_THRESHOLD As UInt16 = 30137

    Private Const NEO240EN_COMMAND_SET_ACSI_FIRMWARE_UPDATE As UInt16 = 30138
    Private Const NEO240EN_COMMAND_SET_ACSI_FIRMWARE_REMOVE As UInt16 = 30139
    Private Const NEO240EN_COMMAND_SET_ACSI_CANCEL_FW_UDPATE As UInt16 = 30140

    Private Const NEO240EN_COMMAND_SET_SERIAL_PORT_CONFIG As UInt16 = 30141
    Private Const NEO240EN_COMMAND_SET_VCC_CONFIG As UInt16 = 30142
    Private Const NEO240EN_COMMAND_SET_VCC_REMOVE_ALL As UInt16 = 30143

    Private Const NEO240EN_COMMAND_SET_NEO_FACTORY_DEFAULTS As UInt16 = 30144
    Private Const NEO240EN_COMMAND_SET_ACSI_RELOAD_CONFIG As UInt16 = 30145

    Private Const NEO240EN_COMMAND_SET_AMP_V_I_MEAS_THRESHOLDS As UInt16 = 30146

    Private Const NEO240EN_COMMAND_SET_LINE_Z_MEAS_CONFIG As UInt16 = 30147
    Private Const NEO240EN_COMMAND_SET_LINE_Z_MEAS_ENABLE As UInt16 = 30148

    Private Const NEO240EN_COMMAND_SET_ZM_EXTRA_INFO_INIT As UInt16 = 30149

    Private Const NEO240EN_COMMAND_SET_ADD_SOURCE_CN As UInt16 = 30150
    Private Const NEO240EN_COMMAND_SET_REMOVE_SOURCE_CN As UInt16 = 30151
    Private Const NEO240EN_COMMAND_SET_EDIT_SOURCE_CN As UInt16 = 30152

    Private Const NEO240EN_COMMAND_SET_SCREEN_SAVER_CONFIG As UInt16 = 30153

    Private Const NEO240EN_COMMAND_SET_SOURCES_BROADCAST As UInt16 = 30154

    Private Const NEO240EN_COMMAND_SET_CALIBRATE_LINE As UInt16 = 30155

    Private Const NEO240EN_COMMAND_SET_LAUNCH_FLEXNET_DISCOVER As UInt16 = 30156
    Private Const NEO240EN_COMMAND_SET_UNLINK_FLEXNET_DEVICE As UInt16 = 30157

    Private Const NEO240EN_COMMAND_SET_VLAN_ID As UInt16 = 30158
    Private Const NEO240EN_COMMAND_SET_DEFAULT_VLAN_ID As UInt16 = 30159


    Private Const NEO240EN_COMMAND_SET_EDIT_HIDDEN_SOURCE As UInt16 = 30160


    ''' <summary>
    ''' ZONE_ROUTE_FROM_SIME (30161) has a later V2 at 30172, and both codes stay defined side by
    ''' side.
    ''' </summary>
    Private Const NEO240EN_COMMAND_SET_ZONE_ROUTE_FROM_SIME As UInt16 = 30161

    Private Const NEO240EN_COMMAND_SET_GEN_ECI_ENTRY_POINT As UInt16 = 30162

    Private Const NEO240EN_COMMAND_SET_OVERRIDE_TEST_VALUES As UInt16 = 30163

    Private Const NEO240EN_COMMAND_SET_TEST_MODE As UInt16 = 30164
    Private Const NEO240EN_COMMAND_SET_STATUS_OUT_TEST As UInt16 = 30165
    Private Const NEO240EN_COMMAND_SET_AUDIO_TEST_MODE As UInt16 = 30166


    Private Const NEO240EN_COMMAND_SET_PRIO_IN_VOLUME As UInt16 = 30167
    Private Const NEO240EN_COMMAND_SET_PRIO_CH_CONFIG As UInt16 = 30168

    Private Const NEO240EN_COMMAND_SET_IMPORT_FLEX_CONFIG As UInt16 = 30169
    Private Const NEO240EN_COMMAND_SET_CLEAR_FLEX_PING_MONITOR As UInt16 = 30170


    Private Const NEO240EN_COMMAND_SET_CONDUCTOR_PRIORITY As UInt16 = 30171

    Private Const NEO240EN_COMMAND_SET_ZONE_ROUTE_FROM_SIME_V2 As UInt16 = 30172

    Private Const NEO240EN_COMMAND_SET_DO_485_SELF_TEST As UInt16 = 30173

    Private Const NEO240EN_COMMAND_SET_ZM_ZONES_REBUILD As UInt16 = 30174
    Private Const NEO240EN_COMMAND_SET_ZM_IMPORT_EXTRA_INFO As UInt16 = 30175

    Private Const NEO240EN_COMMAND_SET_ADD_FLEXNET_DEVICE As UInt16 = 30176

    Private Const NEO240EN_COMMAND_SET_ETX_COMM_WRITE_REG As UInt16 = 30177
    Private Const NEO240EN_COMMAND_SET_ETX_COMM_CONFIG As UInt16 = 30178

    Private Const NEO240EN_COMMAND_SET_UNLINK_ALL_FLEXNET_DEV As UInt16 = 30179

    Private Const NEO240EN_COMMAND_SET_ZONE_COMPOSITION As UInt16 = 30180
    Private Const NEO240EN_COMMAND_SET_MASTER_LINK As UInt16 = 30181

    Private Const NEO240EN_COMMAND_SET_TRACE_LOGIN As UInt16 = 30182
    Private Const NEO240EN_COMMAND_SET_TRACE_PING As UInt16 = 30183


    Private Const NEO240EN_COMMAND_SET_ZONE_GAIN_VA As UInt16 = 30184

    Private Const NEO240EN_COMMAND_SET_SOURCE_VOL_VA As UInt16 = 30185

    Private Const NEO240EN_COMMAND_SET_CLONE_PA_VA_VOLUMES As UInt16 = 30186


    Private Const NEO240EN_COMMAND_SET_FORMAT_SD_CARD As UInt16 = 30187

    Private Const NEO240EN_COMMAND_SET_REMOTE_MAINTENANCE As UInt16 = 30188


    Private Const NEO240EN_COMMAND_SET_LIVE_SOURCE_CONFIG As UInt16 = 30189
    Private Const NEO240EN_COMMAND_SET_LIVE_SOURCE_TEST As UInt16 = 30190

    Private Const NEO240EN_COMMAND_SET_LIVE_SOURCE_TX_CONFIG As UInt16 = 30191

    Private Const NEO240EN_COMMAND_SET_ISL_MANUAL_CONTROL As UInt16 = 30192

    Private Const NEO240EN_COMMAND_SET_SLOW_LIMITER As UInt16 = 30193

    Private Const NEO240EN_COMMAND_SET_OEM As UInt16 = 30194

    Private Const NEO240EN_COMMAND_SET_VA_VOLUMES_ENABLE As UInt16 = 30195

    '////////////////////////////////////////////////////////////////////////////////////////////////////
    '// A PARTIR DE AQUI COMANDOS
    '// UDP  DE MANTENIMIENTO
    '////////////////////////////////////////////////////////////////////////////////////////////////////
    Private Const NEO240EN_COMMAND_SET_EJECUTA_PRUEBA As UInt16 = 33333

    ''' <summary>
    ''' The maintenance code 33333 and DUMMY (39999) lie outside the contiguous 30000–30195 run but
    ''' below the 40000 file band, so they cannot collide with either.
    ''' </summary>
    Private Const NEO240EN_COMMAND_DUMMY As UInt16 = 39999

    '//----------

    Private Const NEO240EN_COMMAND_GET_PING As UInt16 = 20001

    ''' <summary>
    ''' GET codes run from 20001 to 20055 with no gaps, so the next unused value is 20056.
    ''' </summary>
    Private Const NEO240EN_COMMAND_GET_VUMETERS As UInt16 = 20002

    Private Const NEO240EN_COMMAND_GET_CHANNEL_VUMETERS As UInt16 = 20003
    Private Const NEO240EN_COMMAND_GET_SENSE_VUMETERS As UInt16 = 20004


    Private Const NEO240EN_COMMAND_GET_ADC_VUMETERS As UInt16 = 20005


    Private Const NEO240EN_COMMAND_GET_ADAU_CHANNEL_CONFIG As UInt16 = 20006
    Private Const NEO240EN_COMMAND_GET_ADAU_OTHER_CONFIG As UInt16 = 20007

    Private Const NEO240EN_COMMAND_GET_COBRANET_CONFIG As UInt16 = 20008

    Private Const NEO240EN_COMMAND_GET_LOG As UInt16 = 20009

    Private Const NEO240EN_COMMAND_GET_GPIO_STATUS As UInt16 = 20010

    Private Const NEO240EN_COMMAND_GET_SYSTEM_STATUS As UInt16 = 20011

    Private Const NEO240EN_COMMAND_GET_NEO_DEVICE_INFO As UInt16 = 20012
    Private Const NEO240EN_COMMAND_GET_KEY As UInt16 = 20013
    Private Const NEO240EN_COMMAND_GET_GPC_INFO As UInt16 = 20014
    Private Const NEO240EN_COMMAND_GET_DISCOVER As UInt16 = 20015

    Private Const NEO240EN_COMMAND_GET_ZONES_STATUS As UInt16 = 20016

    Private Const NEO240EN_COMMAND_GET_LINE_SUPERVISION_INFO As UInt16 = 20017

    Private Const NEO240EN_COMMAND_GET_EVENTS_STATUS As UInt16 = 20018

    Private Const NEO240EN_COMMAND_GET_INSTALLED_TRIGGERS As UInt16 = 20019
    Private Const NEO240EN_COMMAND_GET_INSTALLED_CONDITIONS As UInt16 = 20020
    Private Const NEO240EN_COMMAND_GET_INSTALLED_ACTIONS As UInt16 = 20021
    Private Const NEO240EN_COMMAND_GET_INSTALLED_EVENTS As UInt16 = 20022

    Private Const NEO240EN_COMMAND_GET_AUDIO_RECORD_LIST As UInt16 = 20023
    Private Const NEO240EN_COMMAND_GET_AUDIO_RECORD_INFO As UInt16 = 20024

    Private Const NEO240EN_COMMAND_GET_INSTALLED_PRESETS As UInt16 = 20025

    Private Const NEO240EN_COMMAND_GET_AMP_SUPERVISION_DATA As UInt16 = 20026
    ''' <summary>
    ''' The _OLD config code (20027) and the later AMP_SUPERVISION_CONFIG code (20037) are separate
    ''' values, and both remain defined.
    ''' </summary>
    Private Const NEO240EN_COMMAND_GET_AMP_SUPERVISION_CONFIG_OLD As UInt16 = 20027


    Private Const NEO240EN_COMMAND_GET_SOURCES_STATUS As UInt16 = 20028
    Private Const NEO240EN_COMMAND_GET_OUTPUTS_STATUS As UInt16 = 20029

    Private Const NEO240EN_COMMAND_GET_ACSI_DEVICES As UInt16 = 20030
    Private Const NEO240EN_COMMAND_GET_ACSI_BUTTON_CONFIG As UInt16 = 20031
    Private Const NEO240EN_COMMAND_GET_ACSI_FIRMWARE_FILES As UInt16 = 20032

    Private Const NEO240EN_COMMAND_GET_SYS_STATUS_FLAGS As UInt16 = 20033

    Private Const NEO240EN_COMMAND_GET_ERRORS_VECTOR As UInt16 = 20034

    Private Const NEO240EN_COMMAND_GET_SERIAL_PORTS_CONFIG As UInt16 = 20035

    Private Const NEO240EN_COMMAND_GET_VCC_CONFIG As UInt16 = 20036

    Private Const NEO240EN_COMMAND_GET_AMP_SUPERVISION_CONFIG As UInt16 = 20037

    Private Const NEO240EN_COMMAND_GET_SOURCES_CN_STATUS As UInt16 = 20038
    Private Const NEO240EN_COMMAND_GET_SOURCES_BROADCAST As UInt16 = 20039

    Private Const NEO240EN_COMMAND_GET_COBRANET_VUMETERS As UInt16 = 20040

    Private Const NEO240EN_COMMAND_GET_DEVICE_TIME As UInt16 = 20041

    Private Const NEO240EN_COMMAND_GET_FLEXNET_DEVICE_INFO As UInt16 = 20042

    Private Const NEO240EN_COMMAND_GET_NEO_EXTENSION_ZM As UInt16 = 20043

    Private Const NEO240EN_COMMAND_GET_ZM_VUMETERS As UInt16 = 20044

    Private Const NEO240EN_COMMAND_GET_FLEX_LINK_MONITOR As UInt16 = 20045

    ''' <summary>
    ''' The FROM_SIME queries (20046 to 20048) have their own codes alongside the general PING,
    ''' ZONES_STATUS and OUTPUTS_STATUS codes.
    ''' </summary>
    Private Const NEO240EN_COMMAND_GET_PING_FROM_SIME As UInt16 = 20046

    Private Const NEO240EN_COMMAND_GET_ZONES_FROM_SIME As UInt16 = 20047
    Private Const NEO240EN_COMMAND_GET_OUTPUTS_FROM_SIME As UInt16 = 20048

    Private Const NEO240EN_COMMAND_GET_485_SELF_TEST_RESULT As UInt16 = 20049

    Private Const NEO240EN_COMMAND_GET_ETX_COMM_CONFIG As UInt16 = 20050

    ''' <summary>
    ''' The register-read codes V1 (20051) and V2 (20053) have LAST_EPS_READBACK (20052) between
    ''' them, so they are not adjacent.
    ''' </summary>
    Private Const NEO240EN_COMMAND_GET_ETX_COMM_READ_REGISTERS_V1 As UInt16 = 20051

    Private Const NEO240EN_COMMAND_GET_LAST_EPS_READBACK As UInt16 = 20052

    Private Const NEO240EN_COMMAND_GET_ETX_COMM_READ_REGISTERS_V2 As UInt16 = 20053

    ''' <summary>
    ''' ZONES_STATUS_V2 (20054) sits alongside the original ZONES_STATUS (20016).
    ''' </summary>
    Private Const NEO240EN_COMMAND_GET_ZONES_STATUS_V2 As UInt16 = 20054

    Private Const NEO240EN_COMMAND_GET_PLAYER_STATUS As UInt16 = 20055

    '//----------

    Private Const NEO240EN_COMMAND_UDP_FILE_READ As UInt16 = 40000
    ''' <summary>
    ''' File transfer codes run from 40000 to 40009 with no gaps, and the enum below takes its
    ''' values from this run.
    ''' </summary>
    Private Const NEO240EN_COMMAND_UDP_FILE_WRITE As UInt16 = 40001
    Private Const NEO240EN_COMMAND_UDP_FILE_DATA As UInt16 = 40002
    Private Const NEO240EN_COMMAND_UDP_FILE_ACK As UInt16 = 40003
    Private Const NEO240EN_COMMAND_UDP_FILE_NACK As UInt16 = 40004
    Private Const NEO240EN_COMMAND_UDP_FILE_ABORT As UInt16 = 40005
    Private Const NEO240EN_COMMAND_UDP_FILE_DIRECTORY_SCAN As UInt16 = 40006
    Private Const NEO240EN_COMMAND_UDP_FILE_ACCEPT_TRANSFER As UInt16 = 40007
    Private Const NEO240EN_COMMAND_UDP_FILE_DENY_TRANSFER As UInt16 = 40008
    Private Const NEO240EN_COMMAND_UDP_FILE_DELETE As UInt16 = 40009

    ''' <summary>
    ''' Each member is set from the constant above, so changing a constant moves its enum member
    ''' with it. The UInt16 base type matches the constants, so no value is narrowed. This lets a
    ''' received code be compared against names such as ACK.
    ''' </summary>
    Private Enum UDP_FILE_OP_CODES As UInt16
        READ = NEO240EN_COMMAND_UDP_FILE_READ
        WRITE = NEO240EN_COMMAND_UDP_FILE_WRITE
        ''' <summary>
        ''' FILE_PACKET is the enum name for the DATA code, 40002. The names differ but the value is
        ''' the same.
        ''' </summary>
        FILE_PACKET = NEO240EN_COMMAND_UDP_FILE_DATA
        ACK = NEO240EN_COMMAND_UDP_FILE_ACK
        NACK = NEO240EN_COMMAND_UDP_FILE_NACK
        ABORT = NEO240EN_COMMAND_UDP_FILE_ABORT
        DIRECTORY_SCAN = NEO240EN_COMMAND_UDP_FILE_DIRECTORY_SCAN
        ''' <summary>
        ''' TRANSFER_ACCEPTED and TRANSFER_DENIED carry the ACCEPT_TRANSFER (40007) and
        ''' DENY_TRANSFER (40008) codes.
        ''' </summary>
        TRANSFER_ACCEPTED = NEO240EN_COMMAND_UDP_FILE_ACCEPT_TRANSFER
        TRANSFER_DENIED = NEO240EN_COMMAND_UDP_FILE_DENY_TRANSFER
        DELETE = NEO240EN_COMMAND_UDP_FILE_DELETE
    End Enum

    '//----------

    Private Const NEO240EN_COMMAND_NOTIFY_FW_UPDATE_SUCCESS As UInt16 = 50001
    ''' <summary>
    ''' There are two notify codes, 50001 and 50002, for the success and the error outcome of a
    ''' firmware update.
    ''' </summary>
    Private Const NEO240EN_COMMAND_NOTIFY_FW_UPDATE_ERROR As UInt16 = 50002

#End Region

#Region "Event Manager"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' VARIABLES PARA CONTROLR EL MODO DE CONEXION UDP CON EL NEO

    Private Const validTriggersPA As String = "GIDTEURrCAaSeV"
    ''' <summary>
    ''' validTriggersPA holds all 14 trigger letters defined below. validTriggersVA holds 9 of them:
    ''' G, E, U, r, C, a, S, e and V. The five letters missing from the VA list, I, D, T, A and R,
    ''' are exactly the letters in forbiddenTriggersForEvac.
    ''' </summary>
    Private Const validTriggersVA As String = "GEUrCaSeV"
    ''' <summary>
    ''' Some letters differ only in case and stand for different triggers: R and r, A and a, E and
    ''' e. Membership tests against these strings must therefore be case-sensitive, or 'r' would
    ''' match 'R'.
    ''' </summary>
    Private Const forbiddenTriggersForEvac As String = "IDTAR"


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' NEO Parameters
    Private Const NEO_EVENT_MANAGER_FILENAME As String = "events.bin"
    ''' <summary>
    ''' Version 7 and magic &amp;H4321 go together with "events.bin", which is 10 characters long
    ''' and within FILE_NAME_NEO_MAX_LEN.
    ''' </summary>
    Private Const EM_PARAMETER_VERSION As UInt16 = 7

    Private Const EM_MAGIC_NUMBER As UInt16 = &H4321


#Region "--------------------------- ACTION ----------------------------"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ACTIONS CONSTANTS
    Private Const ACTION_SET_ROUTE As UShort = 1000
    ''' <summary>
    ''' Action codes run from 1000 to 1015 with no gaps. ACTION_EXECUTE_OTHER_ACTIONS stands well
    ''' apart from this run.
    ''' </summary>
    Private Const ACTION_SET_VOLUME As UShort = 1001
    Private Const ACTION_SET_VOLUME_INCR As UShort = 1002
    Private Const ACTION_SET_MUTE As UShort = 1003
    Private Const ACTION_SEND_UDP_CMD As UShort = 1004
    Private Const ACTION_SEND_RS485_PA_CMD As UShort = 1005
    Private Const ACTION_SET_GPIO As UShort = 1006
    Private Const ACTION_PLAY_MSG As UShort = 1007
    Private Const ACTION_DELAY As UShort = 1008
    Private Const ACTION_UNDO_CHANGES As UShort = 1009
    Private Const ACTION_ENTER_EMG As UShort = 1010
    Private Const ACTION_EXIT_EMG As UShort = 1011
    Private Const ACTION_SEND_RS485_VA_CMD As UShort = 1012
    Private Const ACTION_EVAC_ZONE As UShort = 1013
    Private Const ACTION_ALERT_ZONE As UShort = 1014
    Private Const ACTION_SET_ZONE_EMG As UShort = 1015

    ''' <summary>
    ''' 65535 is &amp;HFFFF, the largest UShort value.
    ''' </summary>
    Private Const ACTION_EXECUTE_OTHER_ACTIONS As UShort = 65535

    'Constantes de tipos de sub-objetos de las acciones
    Private Const ACTION_ITEM_TYPE_MASK As UShort = 61440
    ''' <summary>
    ''' An action item is a 16-bit word split by two masks. The top four bits (61440 = &amp;HF000)
    ''' give the item type, and the low twelve bits (4095 = &amp;H0FFF) give an index from 0 to
    ''' 4095. For example, 8197 And &amp;HF000 is 8192, which is ACTION_ITEM_TYPE_ZONE, and 8197 And
    ''' &amp;H0FFF is 5.
    ''' </summary>
    Private Const ACTION_ITEM_INDEX_MASK As UShort = 4095
    ''' <summary>
    ''' The type values are multiples of 4096, the &amp;H1000 step: 0, then 1 to 7 times 4096, then
    ''' 10 times 4096 for ACTION, plus &amp;HF000. A multiplier of 8 or 9, or one from 11 to 14, is
    ''' not assigned here.
    ''' </summary>
    Private Const ACTION_ITEM_TYPE_VALUE As UShort = 0
    ''' <summary>
    ''' VALUE_NEG equals ACTION_ITEM_TYPE_MASK, so an item masked with the type mask matches it only
    ''' when all four top bits are 1.
    ''' </summary>
    Private Const ACTION_ITEM_TYPE_VALUE_NEG As UShort = 61440
    Private Const ACTION_ITEM_TYPE_SOURCE As UShort = 4096
    Private Const ACTION_ITEM_TYPE_ZONE As UShort = 8192
    Private Const ACTION_ITEM_TYPE_PLAY_MSG_TYPE1 As UShort = 12288
    Private Const ACTION_ITEM_TYPE_PLAY_MSG_TYPE2 As UShort = 16384
    Private Const ACTION_ITEM_TYPE_GPIO As UShort = 20480
    Private Const ACTION_ITEM_TYPE_UDP As UShort = 24576
    Private Const ACTION_ITEM_TYPE_RS485 As UShort = 28672
    Private Const ACTION_ITEM_TYPE_ACTION As UShort = 40960

    ''' <summary>
    ''' The offsets 0, 20 and 30 leave 20 places between the first two and 10 between the last two,
    ''' all far below the 4095 index limit. The ECI offset equals TRIGGER_GPIO_ECI_OFFSET (20).
    ''' </summary>
    Public Const ACTION_ITEM_GPIO_PIN_OFFSET As UShort = 0
    Public Const ACTION_ITEM_ECI_INPUT_OFFSET As UShort = 20
    Public Const ACTION_ITEM_OVERRIDE_OUT_OFFSET As UShort = 30

#End Region

#Region "--------------------- CONDITIONS AND TRIGGERS ----------------------------"
    'Event manager parameters
    ''' <summary>
    ''' Triggers, conditions, actions and events each cap at 99, and a single event holds at
    ''' most 16 actions.
    ''' </summary>
    Public Const EM_MAX_TRIGGERS As UInt16 = 99
    Public Const EM_MAX_CONDITIONS As UInt16 = 99
    Public Const EM_MAX_ACTIONS As UInt16 = 99
    Public Const EM_MAX_EVENTS As UInt16 = 99

    Public Const EM_MAX_ACTIONS_PER_EVENT As UInt16 = 16
    Public Const EM_MAX_EXPR_LENGTH As UInt16 = 64
    ''' <summary>
    ''' The event-manager name and description limits, 31 and 63, are each one below MAX_NAME_LEN
    ''' and MAX_DESC_LEN.
    ''' </summary>
    Public Const EM_MAX_NAME_LENGTH As UInt16 = 31
    Public Const EM_MAX_DESC_LENGTH As UInt16 = 63

    'Condition operators
    ''' <summary>
    ''' These are operator characters for condition expressions, whose length is capped by
    ''' EM_MAX_EXPR_LENGTH (64).
    ''' </summary>
    Public Const COND_AND_CHR As Char = "&"c
    ''' <summary>
    ''' None of the five operator characters is a trigger letter, so any character in an expression
    ''' is either an operator or a trigger code, never both.
    ''' </summary>
    Public Const COND_OR_CHR As Char = "|"c
    Public Const COND_NOT_CHR As Char = "!"c
    Public Const COND_OPEN_BRACKET_CHR As Char = "("c
    Public Const COND_CLOSE_BRACKET_CHR As Char = ")"c

    'Trigger types
    ''' <summary>
    ''' Every trigger code here must also appear in validTriggersPA, and in validTriggersVA when
    ''' it is allowed in VA mode.
    ''' </summary>
    Public Const TRIGGER_TYPE_GPIO As Char = "G"c
    Public Const TRIGGER_TYPE_INPUT As Char = "I"c
    Public Const TRIGGER_TYPE_DATE As Char = "D"c
    Public Const TRIGGER_TYPE_TIME As Char = "T"c
    Public Const TRIGGER_TYPE_EVENT As Char = "E"c
    Public Const TRIGGER_TYPE_UDP As Char = "U"c
    Public Const TRIGGER_TYPE_RS485_PA As Char = "R"c
    Public Const TRIGGER_TYPE_RS485_VA As Char = "r"c
    Public Const TRIGGER_TYPE_CONDITION As Char = "C"c
    Public Const TRIGGER_TYPE_ACSI As Char = "A"c
    Public Const TRIGGER_TYPE_ACSI_VA As Char = "a"c
    Public Const TRIGGER_TYPE_SYS As Char = "S"c
    Public Const TRIGGER_TYPE_ECI As Char = "e"c
    ''' <summary>
    ''' 'V' and 'E' are separate trigger types even though both names refer to events.
    ''' </summary>
    Public Const TRIGGER_TYPE_EVENT_ADV As Char = "V"c

    'Active events
    Public Const EVENT_RET_SINGLE As Byte = 1
    Public Const EVENT_RET_INOUT As Byte = 2
    Public Const EVENT_RET_ACTION As Byte = 3

    'Get Trigger Info keys
    Public Const TRIGGER_KEY_CODE As String = "code"
    Public Const TRIGGER_KEY_DATA As String = "data"

    'Get TRIGGER INFO VALUES
    Public Const TRIGGER_GPIO_ECI_OFFSET As Byte = 20

    ''' <summary>
    ''' The event status flags are the sixteen powers of two from 1 to 32768, one per bit of the
    ''' UInt16. They combine with Or and are tested with And, and no bit is left free for a new
    ''' flag. For example, 1 Or 2 Or 8 = 11 marks an event as active, enabled and running.
    ''' </summary>
    Private Const FLAG_EVENT_STATUS_ACTIVE As UInt16 = 1
    Private Const FLAG_EVENT_STATUS_ENABLED As UInt16 = 2
    Private Const FLAG_EVENT_STATUS_ENABLED_PARTIALLY As UInt16 = 4
    Private Const FLAG_EVENT_STATUS_RUNNING As UInt16 = 8
    Private Const FLAG_EVENT_STATUS_RUNNING_PARTIALLY As UInt16 = 16
    Private Const FLAG_EVENT_STATUS_IN_USE As UInt16 = 32
    Private Const FLAG_EVENT_STATUS_ACTION_RUNNING As UInt16 = 64
    Private Const FLAG_EVENT_STATUS_ACTIONS_DONE As UInt16 = 128
    Private Const FLAG_EVENT_STATUS_DELAY_RUNNING As UInt16 = 256
    Private Const FLAG_EVENT_STATUS_TIMEOUT As UInt16 = 512
    Private Const FLAG_EVENT_STATUS_FIRST_EXE_DONE As UInt16 = 1024
    Private Const FLAG_EVENT_STATUS_SOME_ACTION_DONE As UInt16 = 2048
    Private Const FLAG_EVENT_STATUS_RELAUNCH_ACTIONS As UInt16 = 4096
    Private Const FLAG_EVENT_STATUS_EXTERNAL_LAUNCH As UInt16 = 8192
    Private Const FLAG_EVENT_STATUS_HAS_SET_EMG As UInt16 = 16384
    ''' <summary>
    ''' 32768 is &amp;H8000, the top bit of the UInt16.
    ''' </summary>
    Private Const FLAG_EVENT_STATUS_BLOCKED As UInt16 = 32768

    ''' <summary>
    ''' The condition config flag 1 has the same value as FLAG_EM_EVENT_CONFIG_PARTIAL and
    ''' FLAG_EVENT_STATUS_ACTIVE. The flag sets are separate, so a value means something only
    ''' against the set it was built from.
    ''' </summary>
    Private Const FLAG_EM_CONDITION_CONFIG_DISABLED As UInt16 = 1

    ''' <summary>
    ''' The event config flags use bits 0 to 7 (values 1 to 128), which leaves the upper eight bits
    ''' of the UInt16 unused. For example, 8 Or 128 = 136 sets both VA and VA_NOT_EVAC.
    ''' </summary>
    Private Const FLAG_EM_EVENT_CONFIG_PARTIAL As UInt16 = 1
    Private Const FLAG_EM_EVENT_CONFIG_UNDO_CHANGES As UInt16 = 2
    Private Const FLAG_EM_EVENT_CONFIG_USES_PLAYER_1 As UInt16 = 4
    Private Const FLAG_EM_EVENT_CONFIG_VA As UInt16 = 8
    Private Const FLAG_EM_EVENT_CONFIG_REMEMBER_TRIGGER As UInt16 = 16
    Private Const FLAG_EM_EVENT_CONFIG_DISABLED As UInt16 = 32
    Private Const FLAG_EM_EVENT_CONFIG_USES_PLAYER_2 As UInt16 = 64
    Private Const FLAG_EM_EVENT_CONFIG_VA_NOT_EVAC As UInt16 = 128

    'Item status flags
    Private Const FLAG_ITEM_STATUS_IN_USE As Byte = 32

#End Region

#End Region

#Region "Audio Record"

    ''' <summary>
    ''' The limit on the NEO side is 12 characters against 255 locally. Every fixed file name in
    ''' this class is at most 11 characters, the longest being "fleximp.bin" and "_zminfo.txt".
    ''' </summary>
    Public Const FILE_NAME_NEO_MAX_LEN As UShort = 12
    Public Const FILE_NAME_LOCAL_MAX_LEN As UShort = 255

    ''' <summary>
    ''' "_aux.wav" is 8 characters and "_fw.bin" is 7, both within FILE_NAME_NEO_MAX_LEN.
    ''' </summary>
    Private Const DEFAULT_WAV_AUX_FILENAME As String = "_aux.wav"

    Private Const DEFAULT_FIRMWARE_AUX_FILENAME As String = "_fw.bin"

    ''' <summary>
    ''' KB is MB × 1024 and bytes is KB × 1024, evaluated at compile time as Integer.
    ''' FILE_MAX_LENGHT_MB must therefore stay below 2048, or the byte constant exceeds
    ''' Int32.MaxValue and the build fails.
    ''' </summary>
    Public Const FILE_MAX_LENGHT_KB As Integer = FILE_MAX_LENGHT_MB * 1024
    Public Const FILE_MAX_LENGHT_BYTES As Integer = FILE_MAX_LENGHT_KB * 1024


    ''' <summary>
    ''' 1950 MB gives 1,996,800 KB and 2,044,723,200 bytes, just under Int32.MaxValue
    ''' (2,147,483,647). A value of 2048 MB would reach 2^31 and overflow.
    ''' </summary>
    Public Const AUDIO_RECORDS_MAX_SIZE_MB As Integer = 1950
    Public Const AUDIO_RECORDS_MAX_SIZE_KB As Integer = AUDIO_RECORDS_MAX_SIZE_MB * 1024
    Public Const AUDIO_RECORDS_MAX_SIZE_BYTES As Integer = AUDIO_RECORDS_MAX_SIZE_KB * 1024


    Private Const AUDIO_QUEUE_FOLDER As String = "queue"
    ''' <summary>
    ''' "qP_X.wav" is 8 characters, within FILE_NAME_NEO_MAX_LEN.
    ''' </summary>
    Private Const AUDIO_QUEUE_BASE_FILENAME As String = "qP_X.wav"

#End Region

#Region " Class Implementation "



#End Region

End Class
