' Declares, inside the partial class NEO240EN, the enumerations, serializable structures and event
' delegate types for device limits, serial settings, data block identifiers, error and result
' codes, status bit masks and audio transfer bookkeeping. There are no methods, so nothing here
' runs, and every value is fixed at compile time. Enums whose members are powers of two are bit
' masks that can be combined with Or into one word. The rest are plain codes where one value
' applies at a time. Many enums use implicit numbering, so inserting a member shifts the value of
' every member after it.
Imports System.Threading
Imports NAudio.Wave
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports MELDAREL.Device.Communication
Imports MELDAREL.GenericEventArgs

Partial Public Class NEO240EN

    ''' <summary>
    ''' Byte bounds in MIN/MAX pairs. Both MAX members equal 100, and an enum may hold duplicate
    ''' values, so converting 100 back with ToString or [Enum].GetName can yield either name.
    ''' </summary>
    Public Enum SCREEN_SAVER_LIMITS As Byte
        HI_LEVEL_MIN = 50
        HI_LEVEL_MAX = 100
        LO_LEVEL_MIN = 10
        LO_LEVEL_MAX = 100
    End Enum


    ''' <summary>
    ''' Held as SByte, so every bound must lie within -128 to 127, and all current ones do. Many MIN
    ''' members share -100, so a name cannot be recovered uniquely from a value. Input bounds (-100
    ''' to 10) and priority input bounds (-100 to 12) differ only at the top.
    ''' </summary>
    Public Enum ZONE_MANAGER_VOLUME_LIMITS As SByte

        ZONE_MIN = -100
        ZONE_MAX = 100

        INPUT_MIN = -100
        INPUT_MAX = 10
        PRIO_INPUT_MIN = -100
        PRIO_INPUT_MAX = 12

        OUTPUT_MIN = -100
        OUTPUT_MAX = 0

        OUTPUT_PRIO_CONFIG_MIN = -100
        OUTPUT_PRIO_CONFIG_MAX = 100

        LIVE_SOURCE_MIN = -100
        LIVE_SOURCE_MAX = 0

    End Enum

    ''' <summary>
    ''' The member value is an index, not the rate: numbering starts at 0, so BAUD_RATE_9600 is 5
    ''' and BAUD_RATE_230400 is 11. Turning a member into a rate needs a separate lookup, and
    ''' inserting a rate shifts every later index.
    ''' </summary>
    Public Enum SERIAL_BAUD_RATES As Byte
        BAUD_RATE_300 = 0
        BAUD_RATE_600
        BAUD_RATE_1200
        BAUD_RATE_2400
        BAUD_RATE_4800
        BAUD_RATE_9600
        BAUD_RATE_14400
        BAUD_RATE_19200
        BAUD_RATE_38400
        BAUD_RATE_57600
        BAUD_RATE_115200
        BAUD_RATE_230400
    End Enum

    Public Enum SERIAL_PARITY As Byte
        PARITY_NONE = 0
        PARITY_EVEN
        PARITY_ODD
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the value equals the number of stop bits (TWO_STOP_BITS is 2).
    ''' Zero has no name, yet a field of this type that was never assigned holds that unnamed 0.
    ''' </summary>
    Public Enum SERIAL_STOP_BITS As Byte
        ONE_STOP_BIT = 1
        TWO_STOP_BITS
    End Enum

    Public Enum SERIAL_MODES As Byte
        SERIAL_MODE_232 = 0
        SERIAL_MODE_485
    End Enum

    ''' <summary>
    ''' Marked Serializable so BinaryFormatter can write it, which also requires the three element
    ''' structure types to be serializable. The arrays are Nothing until allocated. Copying this
    ''' structure copies the array references, so both copies share the same elements.
    ''' </summary>
    <Serializable()> _
    Public Structure sNEO240EN_ACSI_DEVICES
        Dim devices() As sNEO240EN_ACSI_DEVICES_TABLE_INFO
        Dim discovered() As sNEO240EN_ACSI_DISCOVERED_INFO
        Dim firmwareFiles() As sNEO240EN_ACSI_FIRMWARE_UPDATE

    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_ACSI_BUTTON
        Dim zoneId() As UInt16
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_ACSI_BOARD
        Dim present As Boolean
        Dim btn() As sNEO240EN_ACSI_BUTTON
    End Structure

    <Serializable()> _
    Public Structure sEOL
        Dim A As Boolean
        Dim B As Boolean
    End Structure

    ''' <summary>
    ''' Implicit numbering runs from 0 to 9 in declaration order, so a model appended after the last
    ''' numbered one keeps every stored value. UNKNOWN is pinned to &amp;HFF, the largest Byte, well
    ''' clear of that run.
    ''' </summary>
    Public Enum NEO_DEVICE_MODELS As Byte
        NEO8060standalone = 0
        NEO8060
        NEO8120E
        NEO8250E
        NEO4250E_L
        NEO4250E
        NEO4500LE
        NEO4500E
        'added V3.0
        NEO8120standalone
        NEO8120

        UNKNOWN = &HFF
    End Enum

    ''' <summary>
    ''' Numbering from 0 puts the eight input channels at 0-7, the eight outputs at 8-15,
    ''' ADAU_OTHERS at 16 and ETX_COMM at 43. That leaves TOTAL_COUNT at 44, the number of members
    ''' before it. An entry added just above TOTAL_COUNT keeps earlier values and raises TOTAL_COUNT
    ''' by one.
    ''' </summary>
    Public Enum NEO_DATA_VERSIONS As UInt16
        'The sequence of this must be respected according to other DEVICES
        ADAU_INPUT_CH_1
        ADAU_INPUT_CH_2
        ADAU_INPUT_CH_3
        ADAU_INPUT_CH_4
        ADAU_INPUT_CH_5
        ADAU_INPUT_CH_6
        ADAU_INPUT_CH_7
        ADAU_INPUT_CH_8

        ADAU_OUTPUT_CH_1
        ADAU_OUTPUT_CH_2
        ADAU_OUTPUT_CH_3
        ADAU_OUTPUT_CH_4
        ADAU_OUTPUT_CH_5
        ADAU_OUTPUT_CH_6
        ADAU_OUTPUT_CH_7
        ADAU_OUTPUT_CH_8

        ADAU_OTHERS
        COBRANET_CONFIG
        NEO_DEVICE_INFO         'Device Model, FW version, Serial Number, TURNS
        GPC
        ZM_ZONES
        LINE_SUPERVISION
        EVENTS_STATUS
        INSTALLED_TRIGGERS
        INSTALLED_CONDITIONS
        INSTALLED_ACTIONS
        INSTALLED_EVENTS
        AUDIO_RECORDS
        INSTALLED_PRESETS
        AMPLIF_AND_PWR_CONFIG   'Amplifiers supervisores, proteccion de amplificadores, etc.
        ZM_SOURCES              'Configuraciones de zm para FUENTES
        ZM_OUTPUTS              'Configuraciones de zm para OUTPUTS
        ACSI_DEVICES
        ACSI_BUTTONS

        SYSTEM_FLAGS
        SERIAL_PORTS
        VCC_DEVICES
        SOURCES_CN
        ZM_EXTRA_INFO
        SOURCES_BROADCAST
        FLEXNET

        EXTENSION_ZM 'added V3.01
        OUTPUTS_FOR_SIME
        ETX_COMM         'added V3.02



        TOTAL_COUNT
        ''' <summary>
        ''' Pinned at 1234, outside the 0 to TOTAL_COUNT run, so it cannot share a value with a
        ''' block identifier while fewer than 1234 members precede it.
        ''' </summary>
        ALL = 1234
    End Enum


    ''' <summary>
    ''' Zero alone is success and every failure is negative, from -1 down to -9, so any failure can
    ''' be detected with a test for less than zero.
    ''' </summary>
    Private Enum NEO_INTERNAL_ERROR_CODES As SByte
        bSUCCESS = 0
        bERROR = -1
        bERROR_PARAM = -2
        bERROR_WRITE = -3
        bERROR_READ = -4
        bERROR_TIMEOUT = -5
        bERROR_NOEXIST = -6
        bERROR_BUSY = -7
        bERROR_SIZE = -8
        bERROR_NOTREADY = -9

    End Enum

    ''' <summary>
    ''' Values run implicitly from ERROR_EXPANSOR_1 = 0 up to ERROR_ISL_VERSION_DETECTION = 122.
    ''' Later blocks are pinned to explicit starts, and each unpinned member is one above its
    ''' predecessor.
    ''' </summary>
    Private Enum ERRORS_VECTOR_POSITIONS As UInt16

        ERROR_EXPANSOR_1 = 0
        ERROR_EXPANSOR_2
        ERROR_EXPANSOR_3
        ERROR_EXPANSOR_4
        ERROR_EXPANSOR_5
        ERROR_EXPANSOR_6
        ERROR_EXPANSOR_7
        ERROR_EXPANSOR_8
        ERROR_EXPANSOR_9
        ERROR_EXPANSOR_10
        ERROR_EXPANSOR_11
        ERROR_EXPANSOR_12
        ERROR_EXPANSOR_13
        ERROR_EXPANSOR_14
        ERROR_EXPANSOR_15

        ERROR_EEPROM
        ERROR_SD_ETX
        ERROR_SD_FR

        ERROR_ADAU_DSP1
        ERROR_ADAU_DSP2

        ERROR_RTC

        ERROR_SWITCH

        ERROR_SOBRETEMPERATURA
        ERROR_DEVICE_NTC_1     'nueva V2.04
        ERROR_DEVICE_NTC_2     'nueva V2.04

        ERROR_MIC_PTT
        ERROR_ECI_EMG
        ERROR_ADAU_FLASH_CODE_MISSING 'Frontal
        ERROR_ADAU_FLASH_CODE_LINK
        ERROR_ADAU_SD_FILE_MISSING
        ERROR_ADAU_SD_FILE_LOADING
        ERROR_ADAU_SD_FILE_CREATING
        ERROR_ADAU_LOADING_DEFAULTS
        ERROR_WEB_MISSING

        ERROR_EEPROM_MAC
        ERROR_DATETIME_LOST
        ERROR_LOG_CACHE_OVERFLOW

        ERROR_ECI_ZONE_1
        ERROR_ECI_ZONE_2
        ERROR_ECI_ZONE_3
        ERROR_ECI_ZONE_4
        ERROR_ECI_ZONE_5
        ERROR_ECI_ZONE_6
        ERROR_ECI_ZONE_7
        ERROR_ECI_ZONE_8

        ERROR_MISSING_ACSI_DEVICE_1
        ERROR_MISSING_ACSI_DEVICE_2
        ERROR_MISSING_ACSI_DEVICE_3
        ERROR_MISSING_ACSI_DEVICE_4
        ERROR_MISSING_ACSI_DEVICE_5
        ERROR_MISSING_ACSI_DEVICE_6
        ERROR_MISSING_ACSI_DEVICE_7
        ERROR_MISSING_ACSI_DEVICE_8

        ERROR_TFT_SCREEN

        ERROR_MAIN_POWER
        ERROR_EMG_POWER

        ERROR_OVERTEMP_AMP_1
        ERROR_OVERTEMP_AMP_2
        ERROR_TEMP_SENSOR_AMP_1
        ERROR_TEMP_SENSOR_AMP_2
        ERROR_AMP_1A_NOT_READY
        ERROR_AMP_1B_NOT_READY
        ERROR_AMP_2A_NOT_READY
        ERROR_AMP_2B_NOT_READY

        ERROR_TEST_GAIN_FAILURE_CH1
        ERROR_TEST_GAIN_FAILURE_CH2
        ERROR_TEST_GAIN_FAILURE_CH3
        ERROR_TEST_GAIN_FAILURE_CH4
        ERROR_TEST_GAIN_FAILURE_CH5
        ERROR_TEST_GAIN_FAILURE_CH6
        ERROR_TEST_GAIN_FAILURE_CH7
        ERROR_TEST_GAIN_FAILURE_CH8

        ERROR_CM2_MODULE_NOT_FOUND
        ERROR_WATCHDOG_RESET
        ERROR_PRESET_LOAD_FAILED

        ERROR_SWITCHING_TO_BACKUP
        ERROR_ACSI_NOISE_ON_ADDR_1
        ERROR_ACSI_NOISE_ON_ADDR_2
        ERROR_ACSI_NOISE_ON_ADDR_3
        ERROR_ACSI_NOISE_ON_ADDR_4
        ERROR_ACSI_NOISE_ON_ADDR_5
        ERROR_ACSI_NOISE_ON_ADDR_6
        ERROR_ACSI_NOISE_ON_ADDR_7
        ERROR_ACSI_NOISE_ON_ADDR_8
        ERROR_ACSI_POWER
        ERROR_ACSI_FIRE_PANEL_1_MISSING
        ERROR_ACSI_FIRE_PANEL_2_MISSING
        ERROR_ACSI_FIRE_PANEL_3_MISSING
        ERROR_ACSI_FIRE_PANEL_4_MISSING
        ERROR_ACSI_FIRE_PANEL_5_MISSING
        ERROR_ACSI_FIRE_PANEL_6_MISSING
        ERROR_ACSI_FIRE_PANEL_7_MISSING
        ERROR_ACSI_FIRE_PANEL_8_MISSING

        ERROR_ACSI_LINK
        ERROR_ECI_RST

        ERROR_FRONTAL_RESET
        ERROR_ETX_RESET

        ERROR_SERIAL_CHIP_RESET
        ERROR_SERIAL_CHIP_NOT_WORKING

        ERROR_FLEXNET_LINK

        ERROR_INIT_GPC
        ERROR_INIT_SPI_CS
        ERROR_INIT_ADAU
        ERROR_INIT_ADS7830
        ERROR_INIT_CM2
        ERROR_INIT_SERIAL
        ERROR_INIT_INTERCOM
        ERROR_INIT_LED_BLINKER
        ERROR_INIT_ZONE_MANAGER
        ERROR_INIT_NNWK
        ERROR_INIT_PARAMETERS_LOAD
        ERROR_INIT_I2C_MANAGER

        ERROR_EEPROM_MAC_DOESNT_MATCH
        ERROR_ZONE_PARAMETERS_LOAD

        'Nuevas en FW 3.0

        ERROR_EVAC_MESSAGE_FAILURE
        ERROR_ALERT_MESSAGE_FAILURE
        ERROR_POWER_SUPPLY_1_MEASUREMENT
        ERROR_POWER_SUPPLY_2_MEASUREMENT

        ERROR_REMOTE_ECI_PATH_FAILURE
        ERROR_SWITCH_MCU_LINK
        ERROR_SWITCH_DSP_LINK
        ERROR_NETWORK_BACKUP_ACTIVE
        ERROR_ISL_VERSION_DETECTION

        ''' <summary>
        ''' Pinned at &amp;H81 (129), which leaves 123 to 128 without a member. The amplifier block
        ''' covers 129-136, and the remote block continues from 137 to 144.
        ''' </summary>
        ERROR_PROT_AMP_CH_1 = &H81
        ERROR_PROT_AMP_CH_2
        ERROR_PROT_AMP_CH_3
        ERROR_PROT_AMP_CH_4
        ERROR_PROT_AMP_CH_5
        ERROR_PROT_AMP_CH_6
        ERROR_PROT_AMP_CH_7
        ERROR_PROT_AMP_CH_8

        ERROR_REMOTE_EMIC_FAILURE_1
        ERROR_REMOTE_EMIC_FAILURE_2
        ERROR_REMOTE_EMIC_FAILURE_3
        ERROR_REMOTE_EMIC_FAILURE_4
        ERROR_REMOTE_EMIC_FAILURE_5
        ERROR_REMOTE_EMIC_FAILURE_6
        ERROR_REMOTE_EMIC_FAILURE_7
        ERROR_REMOTE_EMIC_FAILURE_8     ' 144 $90

        ''' <summary>
        ''' &amp;HB1 is 177, so the A block spans 177-184 and the B block 185-192. Values 145 to 176
        ''' carry no member.
        ''' </summary>
        ERROR_EOL_FAILURE_1_A = &HB1
        ERROR_EOL_FAILURE_2_A
        ERROR_EOL_FAILURE_3_A
        ERROR_EOL_FAILURE_4_A
        ERROR_EOL_FAILURE_5_A
        ERROR_EOL_FAILURE_6_A
        ERROR_EOL_FAILURE_7_A
        ERROR_EOL_FAILURE_8_A    '184 $B8
        ERROR_EOL_FAILURE_1_B    '185 $B9
        ERROR_EOL_FAILURE_2_B
        ERROR_EOL_FAILURE_3_B
        ERROR_EOL_FAILURE_4_B
        ERROR_EOL_FAILURE_5_B
        ERROR_EOL_FAILURE_6_B
        ERROR_EOL_FAILURE_7_B
        ERROR_EOL_FAILURE_8_B   ' 192 $C0


        'Nuevas EOL errores de lineas
        ERROR_OPENC_LINE_1 = &HD5   '213 $D5
        ERROR_OPENC_LINE_2
        ERROR_OPENC_LINE_3
        ERROR_OPENC_LINE_4
        ERROR_OPENC_LINE_5
        ERROR_OPENC_LINE_6
        ERROR_OPENC_LINE_7
        ERROR_OPENC_LINE_8

        ERROR_SHORTC_LINE_1
        ERROR_SHORTC_LINE_2
        ERROR_SHORTC_LINE_3
        ERROR_SHORTC_LINE_4
        ERROR_SHORTC_LINE_5
        ERROR_SHORTC_LINE_6
        ERROR_SHORTC_LINE_7
        ERROR_SHORTC_LINE_8

        ERROR_INVALID_MEAS_LINE_1
        ERROR_INVALID_MEAS_LINE_2
        ERROR_INVALID_MEAS_LINE_3
        ERROR_INVALID_MEAS_LINE_4
        ERROR_INVALID_MEAS_LINE_5
        ERROR_INVALID_MEAS_LINE_6
        ERROR_INVALID_MEAS_LINE_7
        ERROR_INVALID_MEAS_LINE_8      '236 $EC

        ''' <summary>
        ''' Pinned back down to 200 after 236, which the language allows. The run 200-204 falls in
        ''' the empty gap between 192 and 213, so no two members share a value.
        ''' </summary>
        ERROR_INTERCOM = 200
        ERROR_SCK_UNICAST
        ERROR_SCK_BROADCAST
        ERROR_SD_FR_INVALID_FORMAT
        ERROR_FRONTAL_FW_INCOMPATIBLE

        'ultimo:  204 $CC
    End Enum

    ''' <summary>
    ''' Single-bit flags that can be combined; for example, TAG_INSERT Or VLAN_FILTERING is &amp;HA.
    ''' Bits 5 to 7 have no member.
    ''' </summary>
    Private Enum ETX_COMM_CFG_FLAGS As Byte
        DISABLED = &H1
        TAG_INSERT = &H2
        TAG_REMOVE = &H4
        VLAN_FILTERING = &H8
        DISCARD_NON_PVID = &H10
    End Enum

    ''' <summary>
    ''' PORT_B is 0 and PORT_A is 1, so sorting by value does not follow letter order. The five
    ''' ports take 0 to 4.
    ''' </summary>
    Public Enum ETX_COMM_PORTS As Byte
        PORT_B = 0
        PORT_A
        PORT_DSP
        PORT_X
        PORT_MCU
    End Enum

    ''' <summary>
    ''' Sequential codes rather than bits, so a value names exactly one operation. NONE = 0 is also
    ''' what an unassigned field holds.
    ''' </summary>
    Private Enum FILE_INTERNAL_OP_CODE As Byte
        NONE = 0
        READ_ZM_EXTRA_INFO
        FLEXNET_IMPORT
        IMPORT_ZM_EXTRA_INFO
        AUDIO_RECORD_TX
        DONT_GENERATE_EVENTS
    End Enum

    ''' <summary>
    ''' Codes start at &amp;HA0, so the eight types take 160 to 167 (BUTTERWORTH_HPF is &amp;HA7),
    ''' and 0 is not a filter type.
    ''' </summary>
    Public Enum FILTER_TYPES As Byte
        PEAKING = &HA0
        SHELVING_LPF
        SHELVING_HPF
        LOW_PASS
        HIGH_PASS
        PARAMETRIC
        BUTTERWORTH_LPF
        BUTTERWORTH_HPF
    End Enum

    ''' <summary>
    ''' Each status is its own bit, so LINK and UNLINK are independent and a value may have both set
    ''' or neither.
    ''' </summary>
    Private Enum FLEXNET_SLAVES_STATUS_FLAGS As Byte
        LINK = &H1
        PING_UNICAST = &H2
        LINK_ERROR = &H4
        NEED_2_SEND_CFG = &H8
        UNLINK = &H10
    End Enum

    ''' <summary>
    ''' Integer codes from 1 to 3. The value 0, which is the default of an unassigned field, has no
    ''' name.
    ''' </summary>
    Public Enum ITEM_TYPE As Integer
        SOURCE = 1
        ZONE
        OUTPUT
    End Enum

    ''' <summary>
    ''' Only bit 4 (&amp;H10) is named; the other seven bits of the Byte have no member.
    ''' </summary>
    Public Enum LIVE_SOURCES_MODE_FLAGS As Byte
        OVERRIDE_SYS_VOLUME = &H10
    End Enum

    ''' <summary>
    ''' Levels run 0 to 6 in declaration order, with DISABLED at 0. Where levels are compared
    ''' numerically, a later member ranks above an earlier one.
    ''' </summary>
    Public Enum LIVE_SOURCES_PRIO_LEVELS As Byte
        DISABLED = 0
        OVER_SRC_NONE
        OVER_PA_SRC
        OVER_PA_SIME_SRC
        OVER_PA_MSG
        OVER_PA_ACSI
        OVER_PA_PTT
    End Enum

    ''' <summary>
    ''' Each member is one bit of a UInt16. Bits 0 to 11 and 13 to 15 are named, while &amp;H1000
    ''' (bit 12) has none. ENABLE_OVERRIDE_WITH_PA_MICS is &amp;H8000, or 32768, the top bit.
    ''' </summary>
    Private Enum NEO_EXTRA_FEATURES_FLAGS As UInt16
        DISABLE_PA_MIC_IN_VA = &H1
        DISABLE_PA_SRC_IN_VA = &H2
        DISABLE_PA_SRC_IN_BATT = &H4
        ENABLE_PTT_DING_DONG_IN_PA = &H8
        ENABLE_PTT_DING_DONG_IN_VA = &H10
        DISABLE_PTT_SUPERVISION = &H20
        DISABLE_SYSTEM_BEEP = &H40
        DISABLE_DINAMIC_LIMITERS = &H80
        UNDER_SIME_CONTROL = &H100
        ENABLE_PORT_X_AUDIO_ON_EMG = &H200
        ENABLE_PORT_X_DATA_ON_EMG = &H400
        ENABLE_USER_LOG = &H800
        DISABLE_CM2_SUPERVISION = &H2000
        ENABLE_EVENT_UDP_TRIGGER_ECHO = &H4000
        ENABLE_OVERRIDE_WITH_PA_MICS = &H8000US
    End Enum

    ''' <summary>
    ''' UNKNOWN_ERROR takes 0 and OK is 1, so an Integer that was never set reads as UNKNOWN_ERROR,
    ''' and success must be tested against OK, not zero. Numbering is implicit through
    ''' ERROR_FLEXNET_MODEL_INCOMPATIBLE at 74 (ERROR_TIMEOUT is 30), so inserting a member
    ''' renumbers all that follow.
    ''' </summary>
    Public Enum NEO_RESULT As Integer
        UNKNOWN_ERROR = 0
        OK
        ERROR_NOT_CONNECTED
        ERROR_INVALID_OPERANDS
        ERROR_FILENAME_TOO_LONG
        ERROR_ITEM_DEPENDENCY_CONLFICT
        ERROR_INVALID_TRIGGER
        ERROR_INVALID_TRIG_FOR_EVAC
        ERROR_INVALID_TRIG_IN_CONDITION
        ERROR_INVALID_CONDITION
        ERROR_INVALID_ACTION
        ERROR_GPIO_USE_CONFLICT
        ERROR_FORBIDDEN_OPERATIONS_IN_ACTION
        ERROR_INVALID_EVENT
        ERROR_INVALID_EVENT_ENDLESS_LOOP
        ERROR_INVALID_EVENT_BAD_CONDITIONS
        ERROR_INVALID_EVENT_BAD_ACTIONS
        ERROR_ITEM_DOESNT_EXIST
        ERROR_ITEM_ALREADY_EXISTS
        ERROR_ITEM_IN_USE
        ERROR_ITEM_IN_USE_BY_EVENT_MANAGER
        ERROR_ITEM_IN_USE_BY_RUNNING_EVENT
        ERROR_ITEM_IN_USE_BY_ACTIVE_EVENT
        ERROR_EVENT_IS_RUNNING
        ERROR_EVENT_IS_ACTIVE
        ERROR_UNSUPORTED_OPERATION_IN_FW_VER
        ERROR_INVALID_FILE_FORMAT
        ERROR_INVALID_AUDIO_FORMAT
        ERROR_SYSTEM_BUSY
        ERROR_FORBIDDEN_OPERATION
        ERROR_TIMEOUT
        ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE
        ERROR_TRIGGERS_LIMIT_REACHED
        ERROR_CONDITIONS_LIMIT_REACHED
        ERROR_ACTIONS_LIMIT_REACHED
        ERROR_EVENTS_LIMIT_REACHED
        ERROR_ACTIONS_IN_EVENT_LIMIT_REACHED
        ERROR_EXPRESION_TOO_LONG
        ERROR_NAME_TOO_LONG
        ERROR_DESCRIPTION_TOO_LONG
        ERROR_WHILE_ENCODING_TRIGGERS
        ERROR_WHILE_ENCODING_CONDITIONS
        ERROR_WHILE_ENCODING_ACTIONS
        ERROR_WHILE_ENCODING_EVENTS
        ERROR_SERIAL_PORT_UNDER_VCC_CONTROL
        ERROR_SERIAL_PORT_UNDER_EVENT_MANAGER_CONTROL
        ERROR_FILE_SIZE_TOO_LONG
        ERROR_AUDIO_RECORDS_COUNT_LIMIT_REACHED
        ERROR_AUDIO_RECORDS_SIZE_LIMIT_REACHED
        ERROR_CHANNEL_BELONGS_TO_SOME_ZONE
        ERROR_VOLUME_CONFLICT_BETWEEN_OUTPUT_AND_ZONE
        ERROR_INVALID_VOLUME
        ERROR_UNSUPPORTED_VOLUME_FOR_THIS_FW_VER
        ERROR_EVENT_CANNOT_EXECUTE_UNDO_ACTION
        ERROR_COBRANET_SOURCES_FULL
        ERROR_UPDATING_SYSTEM_PARAMETER_ATTEMPTS_REACHED
        ERROR_ENCODING_ACSI_DEVICES
        ERROR_ENCODING_EVENT_MANAGER
        ERROR_ENCODING_ZONE_MANAGER_EXTRA_INFO
        ERROR_ENCODING_FLEXNET_CONFIG
        ERROR_INVALID_FIRMWARE_FILE
        ERROR_MIN_ZONES_COUNT_REACHED
        ERROR_MAX_ZONES_COUNT_REACHED
        ERROR_MAX_FLEXNET_DEVICES_COUNT_REACHED
        ERROR_FLEXNET_DEVICE_ALREADY_EXISTS
        ERROR_FLEXNET_DEVICE_DOESNT_EXISTS
        ERROR_FORBIDDEN_OPERATION_FROM_SIME
        ERROR_ZONE_DOESNT_EXISTS
        ERROR_FORBIDDEN_OPERATION_WHILE_SENDING_AUDIO_FILES
        ERROR_UNSUPPORTED_VOLUME_FOR_THIS_NEO_MODEL
        ERROR_DEVICE_MODEL_MISSMATCH
        DEVICE_NOT_COMPATIBLE_WITH_BUNDLE_FIRMWARE
        ERROR_FORBIDDEN_OPERATION_WHILE_EXTENSIONS_LINKED
        ERROR_INVALID_FIRMWARE_FOR_NEO_EXTENSION
        ERROR_FLEXNET_MODEL_INCOMPATIBLE
    End Enum

    ''' <summary>
    ''' WHITE is 1 and PINK 2; 0 has no name.
    ''' </summary>
    Public Enum NOISE_TYPES As Byte
        WHITE = 1
        PINK
    End Enum

    ''' <summary>
    ''' The first member is 0, so a field of this type that was never assigned reads as that member.
    ''' </summary>
    Private Enum OEM_MODES As Byte
        MELDAREL = 0
        NO_LOGO
    End Enum

    ''' <summary>
    ''' Values 1 to 5. PLAYING_LOOP (5) is a separate value from PLAYING (1), so a test for PLAYING
    ''' alone does not match a looping slot.
    ''' </summary>
    Public Enum PLAYER_SLOT_STATUS As Byte
        PLAYING = 1
        PAUSED
        STOPPED
        RECORDING
        PLAYING_LOOP
    End Enum

    ''' <summary>
    ''' Bits 0 to 2 of a Byte. As separate bits, more than one mode can be set in a single value.
    ''' </summary>
    Private Enum PRIO_MODE_FLAGS As Byte
        MODE_VOL_OVERRIDE = &H1
        MODE_VOL_OFFSET = &H2
        MODE_MUTE_OVERRIDE = &H4
    End Enum

    ''' <summary>
    ''' All 16 bits of the UInt16 are named, from SYS_STATUS_EMG (&amp;H1) to
    ''' SYS_STATUS_RECORD_PLAYING (&amp;H8000), so no further flag fits this type. For example,
    ''' SYS_STATUS_EMG Or SYS_STATUS_EMG_FROM_ECI gives &amp;H21.
    ''' </summary>
    Private Enum SYSTEM_FLAGS As UInt16
        SYS_STATUS_EMG = &H1
        SYS_STATUS_FLT = &H2
        SYS_STATUS_DIS = &H4
        SYS_STATUS_TEST_MODE = &H8
        SYS_STATUS_EMG_FROM_FR = &H10
        SYS_STATUS_EMG_FROM_ECI = &H20
        SYS_STATUS_EMG_FROM_EVENT = &H40
        SYS_STATUS_EMG_FROM_NET = &H80
        SYS_STATUS_EMG_SOURCE_EMIC_ACTIVE = &H100
        SYS_STATUS_EMG_SOURCE_EVAC_ACTIVE = &H200
        SYS_STATUS_EMG_SOURCE_ALERT_ACTIVE = &H400
        SYS_STATUS_EMG_BEEP_PLAYING = &H800
        SYS_STATUS_FLT_BEEP_PLAYING = &H1000
        SYS_STATUS_ACSI_ACTIVE = &H2000
        SYS_STATUS_IDENTIFY_MODE = &H4000
        SYS_STATUS_RECORD_PLAYING = &H8000US
    End Enum

    ''' <summary>
    ''' Values 1 to 4; 0 has no name.
    ''' </summary>
    Public Enum TRIGGER_ACTIVATION_TYPES As Byte
        EVENT_ON = 1
        EVENT_OFF
        LEVEL_ON
        LEVEL_OFF
    End Enum

    ''' <summary>
    ''' Values are fixed and not sequential: DATE_PERIOD (80) is lowest, then DATE_SINGLE (83), then
    ''' DAY_OF_THE_WEEK (87). Numeric order therefore differs from declaration order, and the bytes
    ''' in between have no name.
    ''' </summary>
    Public Enum TRIGGER_DATE_TYPE As Byte
        DATE_SINGLE = 83
        DATE_PERIOD = 80
        DAY_OF_THE_WEEK = 87
    End Enum

    Public Enum TRIGGER_SYS_TYPES As Byte
        PA = 1
        VA
        FLT
        DIS
    End Enum

    ''' <summary>
    ''' Only one device type is defined, numbered 1.
    ''' </summary>
    Public Enum ACSI_DEVICE_TYPES As Byte
        HMI_PLUS = 1
    End Enum

    ''' <summary>
    ''' The 4-bit line status of an EOL supervisor; 0 is OK.
    ''' </summary>
    Public Enum EOL_STATUS_CODES As Byte
        OK = 0
    End Enum

    ''' <summary>
    ''' SYS_BUSY takes 0, so an unassigned field of this type reads as SYS_BUSY.
    ''' </summary>
    Public Enum UDP_TRANSFER_DENIED_REASONS As Byte
        SYS_BUSY = 0
        FILE_DOESNT_EXIST
        READ_ERROR
        UNESPECIFIED_ERROR
    End Enum

    ''' <summary>
    ''' ZM_COMMON_FLAGS use bits 0-5, ZM_OUTPUT_FLAGS bits 6-11 and ZM_ZONE_FLAGS bits 12-15. The
    ''' three sets never overlap, so one UInt16 can hold common flags together with output or zone
    ''' flags.
    ''' </summary>
    Private Enum ZM_COMMON_FLAGS As UInt16
        MUTE = &H1
        EQ_ENABLE = &H2
        SOUND_ENHANCER_ENABLE = &H4
        LOUDNESS_ENABLE = &H8
        FLT_ACTIVE = &H10
        EMG_ACTIVE = &H20
    End Enum

    ''' <summary>
    ''' These flags use bits 0 to 6; for example, LINE_A Or OPENC is &amp;H5. They overlap
    ''' ZM_COMMON_FLAGS bit for bit, so one word cannot hold both sets without ambiguity.
    ''' </summary>
    Private Enum ZM_OUTPUTS_ERROR_FLAGS As UInt16
        LINE_A = &H1
        LINE_B = &H2
        OPENC = &H4
        SHORTC = &H8
        AMP_CH = &H10
        Z_MEAS = &H20
        LINK = &H40
    End Enum

    Private Enum ZM_OUTPUT_FLAGS As UInt16
        BATTERY_MODE = &H40
        SWITCH_BACKUP_FAILED = &H80
        IS_BACKUP_CHANNEL = &H100
        SWITCHED_TO_BACKUP = &H200
        LINE_SUP_ACTIVE_A = &H400
        LINE_SUP_ACTIVE_B = &H800
    End Enum

    ''' <summary>
    ''' SRC_PERMANENT is bit 3, and SRC_PRIO_MASK covers the high four bits, which fit the 0 to 8
    ''' range of ZM_SOURCE_PRIO_LEVELS. If a level is stored shifted left four bits, PRIO_MSG (3)
    ''' becomes &amp;H30, and (flags And SRC_PRIO_MASK) &gt;&gt; 4 gives 3 back.
    ''' </summary>
    Private Enum ZM_SOURCE_FLAGS As Byte
        SRC_PERMANENT = &H8
        SRC_PRIO_MASK = &HF0
    End Enum

    ''' <summary>
    ''' Nine levels from 0 to 8, with each "plus" member one above its base member.
    ''' </summary>
    Public Enum ZM_SOURCE_PRIO_LEVELS As Byte
        PRIO_ZERO = 0
        PRIO_PA
        PRIO_PAplus
        PRIO_MSG
        PRIO_MSGplus
        PRIO_ACSI
        PRIO_ACSIplus
        PRIO_PTT
        PRIO_PTTplus
    End Enum

    Private Enum ZM_ZONE_FLAGS As UInt16
        DIS_ACTIVE = &H1000
        PTT_ROUTED = &H2000
        PTT_EMG_ROUTED = &H4000
        IS_PLAYING_EMG = &H8000US
    End Enum

    ''' <summary>
    ''' Delegate signatures for the class's events. Those without parameters pass no data, so a
    ''' handler learns only that the event fired. Several others pass the sender's IP string first.
    ''' </summary>
    Private Delegate Sub amp_supervisor_new_dataEventHandler()
    Private Delegate Sub cobranet_vumeters_receivedEventHandler()
    Private Delegate Sub data_ChangedEventHandler()
    Public Delegate Sub data_On_DateEventHandler()
    Public Delegate Sub device_reset_occurredEventHandler()
    Public Delegate Sub evAcsiModeChangedEventHandler(ByVal senderIp As String, ByVal new_status As Boolean)
    Private Delegate Sub evAllAudioFileTxDoneEventHandler()
    Private Delegate Sub evAudioFileTxErrorEventHandler(ByVal filename As String)
    Private Delegate Sub evAudioFileTxSuccessEventHandler(ByVal filename As String)
    Private Delegate Sub evCommToolRegValReceivedEventHandler(ByVal addrs() As Byte, ByVal regVal() As Byte)
    Public Delegate Sub evEMGStatusChangedEventHandler(ByVal senderIp As String, ByVal emgIsActive As Boolean)
    Public Delegate Sub evInstallationVersionChangedEventHandler(ByVal senderIp As String, ByVal new_value As UInt32)
    ''' <summary>
    ''' The id, gain and mute arrays are separate parameters, and nothing in the signature keeps
    ''' their lengths equal.
    ''' </summary>
    Private Delegate Sub evSimeSourcesGainChangedEventHandler(ByVal senderIp As String, ByVal sourceId() As UInt16, ByVal sourceGain() As SByte, ByVal sourceMute() As Boolean)
    Private Delegate Sub evSimeZoneGainChangedEventHandler(ByVal senderIp As String, ByVal zoneId() As UInt16, ByVal zoneGain() As SByte)
    Private Delegate Sub evSimeZoneRoutingChangedEventHandler(ByVal senderIp As String, ByVal zoneId() As UInt16, ByVal neoSources() As Byte, ByVal zonesRoutingChangedSimeSources() As UInt16)
    Private Delegate Sub event_Manager_On_DateEventHandler()
    Private Delegate Sub firmware_update_resultEventHandler(ByVal ok As Boolean)
    Private Delegate Sub receive_Adau_Config_DataEventHandler()
    Private Delegate Sub receive_Adau_Vum_ReadEventHandler()
    Private Delegate Sub received_LogEventHandler()



#Region "SD_CARD_FILES"

    ''' <summary>
    ''' Values 1 to 3; 0 has no name.
    ''' </summary>
    Private Enum SD_CARDS As Byte
        ETX = 1
        PIC
        ETX_ACSI_FW
    End Enum

#End Region

#Region "COMM"

    ''' <summary>
    ''' The leading underscore is needed because an identifier cannot start with a digit. The
    ''' member's value is 24000.
    ''' </summary>
    Private Enum AUDIO_SAMPLE_RATES As Integer
        _24KHz = 24000
    End Enum

    ''' <summary>
    ''' A new queue entry starts WAITING.
    ''' </summary>
    Private Enum AUDIO_RECORD_TX_STATUS As Byte
        WAITING = 0
        SENDING
        ABORTED
    End Enum

    ''' <summary>
    ''' Because this is a Structure, reading an array element into a local gives a copy. Changing
    ''' status on that copy leaves the array element unchanged until it is written back.
    ''' </summary>
    Private Structure sAUDIO_RECORD_TX_INFO
        Dim uid As UInt32
        Dim status As AUDIO_RECORD_TX_STATUS
        Dim auxFilePath As String
        Dim auxFileSize As ULong
    End Structure

    ''' <summary>
    ''' The timer, the mutex and the arrays are references, so copying this structure shares those
    ''' objects, while the numeric counters are copied independently.
    ''' </summary>
    Private Structure sAUDIO_RECORD_TX_CONTROL
        Dim queue() As sAUDIO_RECORD_TX_INFO
        Dim done() As sAUDIO_RECORD_TX_INFO
        Dim timer As System.Timers.Timer
        Dim mutex As Mutex
        Dim startTime As Date
        Dim lastSpeeds() As ULong
        Dim globalProcess As Single
        ''' <summary>
        ''' The byte counters are ULong, so a subtraction whose result would be negative throws
        ''' OverflowException under VB's default integer overflow checks.
        ''' </summary>
        Dim sentBytes As ULong
        Dim failedBytes As ULong
        Dim curSentBytes As ULong
        Dim totalBytes As ULong
        ''' <summary>
        ''' A Byte holds 0 to 255, so incrementing past 255 likewise overflows.
        ''' </summary>
        Dim delayTicks As Byte

    End Structure

#End Region

#Region "COBRANET"

    ''' <summary>
    ''' Declared without an access modifier inside the class, so it is Public, and unlike the ACSI
    ''' structures it is not marked Serializable. Each SByte element holds -128 to 127.
    ''' </summary>
    Structure sCOBRANET_VUMETERS
        Dim inputPeak() As SByte
        Dim inputRMS() As SByte
        Dim outputPeak() As SByte
        Dim outputRMS() As SByte
    End Structure

#End Region

End Class
