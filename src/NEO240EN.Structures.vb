Imports System.Net.Sockets
Imports System.Net

Partial Public Class NEO240EN

#Region "Structs"
    ''' <summary>
    ''' Records marked Serializable are written by .NET formatters by field name and type.
    ''' Renaming or retyping a serialized field stops data saved earlier from loading into it.
    ''' </summary>
    <Serializable()> _
    Public Structure sNEO240EN_EOL_CONFIG
        ''' <summary>
        ''' The A and B members come in pairs of an enable flag and a status. Clearing enableA or
        ''' enableB does not change statusA or statusB. A new record holds False in every flag and 0
        ''' in both statuses, whether or not EOL_STATUS_CODES names a member with that value.
        ''' </summary>
        Public enableA As Boolean
        Public enableB As Boolean
        Public statusA As EOL_STATUS_CODES
        Public statusB As EOL_STATUS_CODES
        Public testToneActive As Boolean
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_LINE_SUPERVISION
        ''' <summary>
        ''' toneFreq_Hz is a Single, so unlike toneVolume_dB it can carry fractional values. Nothing
        ''' in the record limits its range.
        ''' </summary>
        Public toneFreq_Hz As Single
        ''' <summary>
        ''' This is an SByte, so the level is a whole number from -128 to 127, and fractional
        ''' values do not fit.
        ''' </summary>
        Public toneVolume_dB As SByte
        ''' <summary>
        ''' testPeriod_seg is a UShort holding 0 to 65535, so assigning 70000 raises
        ''' OverflowException under the default overflow checking. fakeActThreshold is signed, from
        ''' -128 to 127.
        ''' </summary>
        Public testPeriod_seg As UShort
        Public fakeActThreshold As SByte
        ''' <summary>
        ''' eol is Nothing in a new record until it is allocated. The same is true of every
        ''' array field declared in these structures, so check for Nothing before reading
        ''' Length.
        ''' </summary>
        Public eol() As sNEO240EN_EOL_CONFIG
    End Structure

    <Serializable()> _
            Public Structure sNEO240EN_DEVICE_INFO
        ''' <summary>
        ''' modelo, serial, so_ver and ap_ver are serialized strings that stay Nothing until
        ''' assigned. Calling an instance member such as Length on one of them before then raises
        ''' NullReferenceException.
        ''' </summary>
        Public modelo As String
        Public serial As String
        Public so_ver As String
        Public ap_ver As String
        ''' <summary>
        ''' etxFwVer and frontFwVer are not serialized, but etxBuildNum and frontBuildNum are.
        ''' After a round-trip the build numbers keep their saved values while these two fields
        ''' read 0.
        ''' </summary>
        <NonSerialized()> _
        Public etxFwVer As UInt16
        <NonSerialized()> _
        Public frontFwVer As UInt16

        ''' <summary>
        ''' place is kept across serialization, unlike the two firmware version fields above it.
        ''' </summary>
        Public place As String
        ''' <summary>
        ''' The type does not fix how many bytes mac holds, and nothing here checks its length.
        ''' </summary>
        Public mac() As Byte
        ''' <summary>
        ''' passL2 and passL3 each have their own enable flag. A string can stay set while its flag
        ''' is False, and both the string and the flag are saved with the configuration.
        ''' </summary>
        Public passL2Enable As Boolean
        Public passL3Enable As Boolean
        Public passL2 As String
        Public passL3 As String

        ''' <summary>
        ''' These six flags are independent Booleans saved with the configuration. The record allows
        ''' any combination of them.
        ''' </summary>
        Public PA_MIC_in_VA_Enable As Boolean
        Public PA_SRC_in_VA_Enable As Boolean
        Public PA_SRC_in_Batt_Enable As Boolean
        Public Ptt_ding_dong_in_PA As Boolean
        Public Ptt_ding_dong_in_VA As Boolean
        Public Ptt_supervision_disabled As Boolean
        ''' <summary>
        ''' sysUnderSimeControl is excluded from serialization, so it reads False after loading
        ''' whatever value was saved.
        ''' </summary>
        <NonSerialized()> Public sysUnderSimeControl As Boolean

        ''' <summary>
        ''' enablePortXAudioOnEMG is saved but enablePortXDataOnEMG below it is not. After a
        ''' round-trip the audio flag keeps its value while the data flag reads False.
        ''' </summary>
        Public enablePortXAudioOnEMG As Boolean
        <NonSerialized()> Public enablePortXDataOnEMG As Boolean
        ''' <summary>
        ''' Both flags are excluded from serialization, so a loaded configuration has them False
        ''' whatever was saved.
        ''' </summary>
        <NonSerialized()> Public Disable_system_beep As Boolean                      'Disable local systems generated audio in normal mode
        <NonSerialized()> Public Disable_dinamic_limiters As Boolean                 'Disable all dinamic limiters
        ''' <summary>
        ''' This field is serialized, so sT_SCREEN_SAVER_CONFIG must stay Serializable, or
        ''' saving this record throws SerializationException.
        ''' </summary>
        Public ScreenSaver As sT_SCREEN_SAVER_CONFIG
        ''' <summary>
        ''' bootloader_ver is excluded and reads Nothing after loading, while so_ver and ap_ver keep
        ''' their saved values.
        ''' </summary>
        <NonSerialized()> Public bootloader_ver As String
        ''' <summary>
        ''' master and extension are separate saved flags, and nothing in the record stops both, or
        ''' neither, from being True.
        ''' </summary>
        Public master As Boolean
        Public extension As Boolean
        ''' <summary>
        ''' installationVersion and conductorPriority are not serialized, so both read 0 after
        ''' loading.
        ''' </summary>
        <NonSerialized()> Public installationVersion As UInteger
        ''' <summary>
        ''' outputsCount is a Byte, so it can count at most 255. The same name is a Byte in the
        ''' FlexNet slave records but a UShort in sNEO240EN_SIME_INFO.
        ''' </summary>
        Public outputsCount As Byte
        <NonSerialized()> Public conductorPriority As Byte
        ''' <summary>
        ''' modelCode and fixedModel are both saved. A new record holds 0 in modelCode, whether or
        ''' not NEO_DEVICE_MODELS names a member with that value.
        ''' </summary>
        Public modelCode As NEO_DEVICE_MODELS
        Public fixedModel As Boolean
        ''' <summary>
        ''' etxBuildNum and frontBuildNum are Bytes from 0 to 255.
        ''' </summary>
        Public etxBuildNum As Byte
        Public enableUserLog As Boolean
        Public disableCM2Supervision As Boolean
        ''' <summary>
        ''' oem is excluded from serialization and reads False after loading.
        ''' </summary>
        <NonSerialized()> Public oem As Boolean
        Public frontBuildNum As Byte
        Public enableUDPTriggerEcho As Boolean
        Public enableOverrideWithPAMics As Boolean
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_COBRANET_SLOT
        ''' <summary>
        ''' bundle_addr is a signed Short, while the bundle fields elsewhere (cn_bundle,
        ''' src_bundle, bundle, audioTestBundle) are UInt16. Moving a value above 32767, such as
        ''' 40000, into it raises OverflowException under the default Visual Basic integer
        ''' overflow checking.
        ''' </summary>
        Public bundle_addr As Short
        ''' <summary>
        ''' submap has no fixed length. A slot copied by assignment still points at the same submap
        ''' array, so a copy that must change on its own needs a new array, for example from
        ''' submap.Clone().
        ''' </summary>
        Public submap() As Byte
    End Structure

    ''' <summary>
    ''' The input and output slot lists are separate arrays that may differ in length, and the
    ''' record ties neither one to a count.
    ''' </summary>
    <Serializable()> _
    Public Structure sNEO240EN_CM2
        Public inSlot() As sNEO240EN_COBRANET_SLOT
        Public outSlot() As sNEO240EN_COBRANET_SLOT
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_HARD_CLIP
        ''' <summary>
        ''' hi and low are plain Singles, and nothing here keeps hi above low. Input and output
        ''' channels both use this same record type for their hard clip.
        ''' </summary>
        Public hi As Single
        Public low As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_LIMITER
        ''' <summary>
        ''' rms_tc and decay are Shorts from -32768 to 32767, and threshold is an unbounded Single.
        ''' The output channel holds two of these records, limiter and slowLimiter, and each has its
        ''' own enable flag.
        ''' </summary>
        Public enable As Boolean
        Public rms_tc As Short
        Public decay As Short
        Public threshold As Single
    End Structure

    <Serializable()> _
            Public Structure sNEO240EN_AVC
        ''' <summary>
        ''' maxAtt and maxGain are unsigned Bytes from 0 to 255, while outputLvl and freezeLvl are
        ''' SBytes from -128 to 127. Only the last two can be negative.
        ''' </summary>
        Public enable As Boolean
        Public decayRate As Single
        Public maxAtt As Byte
        Public maxGain As Byte
        Public outputLvl As SByte
        Public freezeLvl As SByte
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_LOUDNESS
        ''' <summary>
        ''' loFreq and hiFreq are UIntegers and cannot be negative, and nothing requires loFreq to
        ''' be below hiFreq. The three dB fields are Singles and may be fractional.
        ''' </summary>
        Public enable As Boolean
        Public mainLevel_dB As Single
        Public loBoost_dB As Single
        Public hiBoost_dB As Single
        Public loFreq As UInteger
        Public hiFreq As UInteger
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_FILTER
        ''' <summary>
        ''' sNEO240EN_FILTER and sNEO240EN_EQ_BAR declare the same six fields in the same order, but
        ''' they are separate types. A value of one cannot be assigned to a variable of the other,
        ''' so it has to be copied field by field.
        ''' </summary>
        Public enable As Boolean
        Public type As Byte
        Public freq As UInt32
        Public gain As Short
        Public boost As Short
        Public Q_Slope As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_EQ_BAR
        Public enable As Boolean
        ''' <summary>
        ''' type is a raw Byte here and in sNEO240EN_FILTER, so any value from 0 to 255 can be
        ''' stored. freq is a UInt32 and cannot go negative, while gain and boost are signed Shorts.
        ''' </summary>
        Public type As Byte
        Public freq As UInt32
        Public gain As Short
        Public boost As Short
        Public Q_Slope As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_TONE_GENERATOR
        ''' <summary>
        ''' The output channel holds this record next to a sNEO240EN_TONE_MIXER, and each has its
        ''' own fields. tone is a Single.
        ''' </summary>
        Public enable As Boolean
        Public tone As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_TONE_MIXER
        ''' <summary>
        ''' Each of the three levels is an SByte from -128 to 127.
        ''' </summary>
        Public tone_signal_dB As SByte
        Public audio_signal_dB As SByte
        Public noise_signal_dB As SByte
    End Structure

    <Serializable()> _
    Public Structure sT_SCREEN_SAVER_CONFIG
        ''' <summary>
        ''' hiLevel and loLevel are Bytes from 0 to 255, and nothing here requires hiLevel to be
        ''' above loLevel.
        ''' </summary>
        Public enable As Boolean
        Public hiLevel As Byte
        Public loLevel As Byte
    End Structure


    <Serializable()> _
    Public Structure sT_ACTION
        ''' <summary>
        ''' dataVer is left out of serialization here and in every record that marks it the same
        ''' way. It reads 0 after a round-trip.
        ''' </summary>
        <NonSerialized()> Public dataVer As Short
        ''' <summary>
        ''' The typed sT_Action_ records below repeat the id, action, name and desc fields, add an
        ''' info string in place of in_use, and then add their own parameters.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public in_use As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Alert_Zone
        ''' <summary>
        ''' zones holds UShort values, the same type as sT_ZONE_STATUS.id. sT_Action_Evac_Zone and
        ''' sT_Action_Set_Zone_EMG have the same fields with the same types, but they are separate
        ''' types.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public enable As Boolean
        Public zones() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Command_RS485
        ''' <summary>
        ''' cmd_bin and cmd_text can both be filled at once, and nothing in the record keeps them
        ''' consistent with is_text_cmd.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public cmd_bin() As Byte
        Public cmd_text As String
        Public is_text_cmd As Boolean
        Public portVa As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Command_UDP
        ''' <summary>
        ''' The type does not fix the length of ip. port is a UShort from 0 to 65535, which covers
        ''' the full range of UDP port numbers.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public ip() As Byte
        Public port As UShort
        Public cmd_bin() As Byte
        Public cmd_text As String
        Public is_text_cmd As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Delay
        ''' <summary>
        ''' hours, minutes and seconds are separate UShorts, each up to 65535. Nothing limits
        ''' minutes or seconds to 0 to 59, so a value such as 90 minutes is stored as it is.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public hours As UShort
        Public minutes As UShort
        Public seconds As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Enter_EMG
        ''' <summary>
        ''' Enter_EMG, Exit_EMG and Undo_Changes carry only the shared header fields and have no
        ''' parameters of their own.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Evac_Zone
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public enable As Boolean
        Public zones() As UShort
    End Structure


    <Serializable()> _
            Public Structure sT_Action_Execute_Other_Actions
        ''' <summary>
        ''' actions holds Bytes, the same type as sT_ACTION.id. The record does not reject repeated
        ''' entries.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public actions() As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Exit_EMG
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
    End Structure

    <Serializable()> _
    Public Structure sT_Action_GPIO
        ''' <summary>
        ''' value is a single Boolean stored beside two lists. gpio holds Bytes and override holds
        ''' UShorts, and the two arrays are not tied to the same length.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public value As Boolean
        Public gpio() As Byte
        Public override() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Mute
        ''' <summary>
        ''' mute is a single flag beside two independent UShort lists. Either list may be Nothing or
        ''' empty.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public mute As Boolean
        Public sources() As UShort
        Public zones() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Play_Msg
        ''' <summary>
        ''' repetitions and playerSlot are Bytes from 0 to 255. msgId is a String, the same type as
        ''' sT_AUDIO_RECORD.id.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public loopMode As Boolean
        Public repetitions As Byte
        Public msgId As String
        Public playerSlot As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Set_Zone_EMG
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public enable As Boolean
        Public zones() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Route
        ''' <summary>
        ''' source is a single UShort while zones is a list, so one record pairs one value with many
        ''' zones.
        ''' </summary>
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        Public source As UShort
        Public zones() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Undo_Changes
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Volume
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' vol is a signed Short from -32768 to 32767, wider than the SByte gain fields of the zone
        ''' manager records.
        ''' </summary>
        Public vol As Short
        Public sources() As UShort
        Public zones() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Action_Volume_Incr
        Public id As Byte
        Public action() As Byte
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' vol_incr is a signed Short, so a negative value such as -3 fits as well as a positive
        ''' one.
        ''' </summary>
        Public vol_incr As Short
        Public sources() As UShort
        Public zones() As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_AUDIO_RECORD
        <NonSerialized()> Public dataVer As Short
        ''' <summary>
        ''' size is a UInteger, from 0 to 4294967295. min and sec are Bytes, and nothing limits sec
        ''' to 0 to 59.
        ''' </summary>
        Public size As UInteger
        Public id As String
        Public name As String
        Public desc As String
        Public min As Byte
        Public sec As Byte
        ''' <summary>
        ''' isEvacFile and isAlertFile are independent flags, and the record allows both to be True.
        ''' </summary>
        Public isEvacFile As Boolean
        Public isAlertFile As Boolean
        ''' <summary>
        ''' hasChecksum and sampleRate are not serialized, and they read back as False and 0.
        ''' </summary>
        <NonSerialized()> Public hasChecksum As Boolean
        <NonSerialized()> Public sampleRate As UShort
    End Structure

    <Serializable()> _
        Public Structure sT_CONDITION
        <NonSerialized()> Public dataVer As Short
        ''' <summary>
        ''' expr is a plain String, and nothing in this record checks its content.
        ''' </summary>
        Public id As Byte
        Public enabled As Boolean
        Public expr As String
        Public name As String
        Public desc As String
        Public in_use As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_EVENT
        <NonSerialized()> Public dataVer As Short
        ''' <summary>
        ''' id is a Byte, so at most 256 events (0 to 255) can be told apart. Trigger,
        ''' condition, action and preset ids have the same limit.
        ''' </summary>
        Public id As Byte
        ''' <summary>
        ''' cond_in and cond_out are Bytes, the same type as sT_CONDITION.id. prio, ret and
        ''' repetitions are Bytes from 0 to 255.
        ''' </summary>
        Public cond_in As Byte
        Public cond_out As Byte
        Public actions() As Byte
        Public prio As Byte
        Public ret As Byte
        Public partialEvent As Boolean
        Public undoChanges As Boolean
        Public evacSequence As Boolean
        Public rememberTrig As Boolean
        Public repetitions As Byte
        ''' <summary>
        ''' to_min and to_sec are separate Bytes, and nothing limits to_sec to 0 to 59.
        ''' </summary>
        Public to_min As Byte
        Public to_sec As Byte
        Public enabled As Boolean
        Public name As String
        Public desc As String
        ''' <summary>
        ''' This field is not serialized, so a deserialized event holds DateTime.MinValue here.
        ''' </summary>
        <NonSerialized()> Public lastExecution As DateTime
        Public in_use As Boolean
        Public uiid As Byte
        Public vaEvent As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_TRIGGER
        <NonSerialized()> Public dataVer As Short
        ''' <summary>
        ''' code is a String and data is a Byte array of unfixed length. The typed sT_Trigger_
        ''' records below repeat id, code, name and desc, add an info string, and then add their own
        ''' parameters.
        ''' </summary>
        Public id As Byte
        Public code As String
        Public data() As Byte
        Public name As String
        Public desc As String
        Public in_use As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_ACSI
        ''' <summary>
        ''' type, addr and button are Bytes from 0 to 255. addr has the same type as the addr field
        ''' of sNEO240EN_ACSI_DEVICES_TABLE_INFO.
        ''' </summary>
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        Public type As Byte
        Public addr As Byte
        Public button As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_COMMAND_RS485
        ''' <summary>
        ''' The fields follow sT_Action_Command_RS485 without the action array. cmd_bin and cmd_text
        ''' again stand side by side, and nothing ties them to is_text_cmd.
        ''' </summary>
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        Public cmd_bin() As Byte
        Public cmd_text As String
        Public is_text_cmd As Boolean
        Public portVA As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_COMMAND_UDP
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        Public cmd_bin() As Byte
        Public cmd_text As String
        Public is_text_cmd As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_CONDITION
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' condId is a Byte, the same type as sT_CONDITION.id.
        ''' </summary>
        Public condId As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_DATE
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' The start and finish parts are plain Integers rather than DateTime values, so values
        ''' such as month 13 can be stored. Passing them to the DateTime constructor raises
        ''' ArgumentOutOfRangeException. dow has no fixed length.
        ''' </summary>
        Public subType As Byte
        Public startY As Integer
        Public startM As Integer
        Public startD As Integer
        Public finishY As Integer
        Public finishM As Integer
        Public finishD As Integer
        Public dow() As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_ECI
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' eciNum is a UShort from 0 to 65535, while gpioNum in sT_Trigger_GPIO and inputNum in
        ''' sT_Trigger_INPUT are Bytes.
        ''' </summary>
        Public eciNum As UShort
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_EVENT
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' eventId is a Byte, the same type as sT_EVENT.id. A new record holds 0 in activation,
        ''' whether or not TRIGGER_ACTIVATION_TYPES names a member with that value.
        ''' </summary>
        Public eventId As Byte
        Public activation As TRIGGER_ACTIVATION_TYPES
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_GPIO
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        Public gpioNum As Byte
        Public eci As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_INPUT
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        Public inputNum As Byte
        ''' <summary>
        ''' level is an SByte from -128 to 127.
        ''' </summary>
        Public level As SByte
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_SYS
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' type and act are enumerations, not raw Bytes like the type field of sT_Trigger_ACSI. A
        ''' new record holds 0 in both.
        ''' </summary>
        Public type As TRIGGER_SYS_TYPES
        Public act As TRIGGER_ACTIVATION_TYPES
    End Structure

    <Serializable()> _
    Public Structure sT_Trigger_TIME
        Public id As Byte
        Public code As String
        Public name As String
        Public desc As String
        Public info As String
        ''' <summary>
        ''' The six time parts are Bytes. Nothing limits hours to 0 to 23 or minutes and seconds to
        ''' 0 to 59, and nothing orders the start before the finish.
        ''' </summary>
        Public startH As Byte
        Public startM As Byte
        Public startS As Byte
        Public finishH As Byte
        Public finishM As Byte
        Public finishS As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_PRESET
        <NonSerialized()> Public dataVer As Short
        Public id As Byte
        ''' <summary>
        ''' dt is a serialized DateTime, so it survives a round-trip while dataVer does not.
        ''' </summary>
        Public dt As DateTime
        Public name As String
        Public desc As String
    End Structure

    ''' <summary>
    ''' Only fields without NonSerialized go through a .NET formatter. After deserializing, cm2,
    ''' model, audioRecords, presets, both power24V flags, sime_info, etx_comm, isl and
    ''' playerSlots come back as Nothing, False or zeroed structures, and they have to be filled
    ''' again from the device.
    ''' </summary>
    <Serializable()> _
            Public Structure sNEO240EN_NEO_CONFIG
        ''' <summary>
        ''' Serialized fields are written with their nested members, and each nested NonSerialized
        ''' member is dropped on its own. A kept field such as zm therefore still loses the dataVer
        ''' and vum values inside it.
        ''' </summary>
        Public adau As sNEO240EN_ADAU_DEVICE
        ''' <summary>
        ''' sNEO240EN_CM2 is Serializable itself, but this field is excluded, so the slot maps
        ''' are not part of a saved configuration.
        ''' </summary>
        <NonSerialized()> Public cm2 As sNEO240EN_CM2
        ''' <summary>
        ''' These records are value types. Assigning one to another variable copies its fields,
        ''' but the arrays inside it stay shared. Changing an element of reles, key, vcc or any
        ''' nested array through the copy therefore changes the original as well.
        ''' </summary>
        Public reles() As Boolean
        ''' <summary>
        ''' eci, ioPins, ampSupervisionConfig, powerConfig and acsi are serialized fields. Their
        ''' structure types must be Serializable too, or saving the configuration throws
        ''' SerializationException.
        ''' </summary>
        Public eci As stNEO240EN_ECI_INPUTS
        Public ioPins As stIO_PINS
        Public key() As Byte
        <NonSerialized()> Public model As String
        Public zm As sT_ZONE_MANAGER
        Public ethConfig As sNEO240EN_ETHERNET_CONFIG
        Public deviceInfo As sNEO240EN_DEVICE_INFO
        ''' <summary>
        ''' events is saved with the installed trigger, condition, action and event lists. The
        ''' members marked NonSerialized inside each entry are left out.
        ''' </summary>
        Public events As sNEO240EN_EVENTS_STATUS
        <NonSerialized()> Public audioRecords() As sT_AUDIO_RECORD
        <NonSerialized()> Public presets() As sT_PRESET
        Public ampSupervisionConfig As stAMP_SUPERVISION_CONFIG
        Public lineSupervisor As sNEO240EN_LINE_SUPERVISION
        Public powerConfig As stPOWER_CONFIG
        Public acsi As sNEO240EN_ACSI_DEVICES
        <NonSerialized()> Public power24V_active As Boolean
        <NonSerialized()> Public power24V_ok As Boolean
        Public systemStatus As sNEO240EN_SYS_STATUS
        Public serialPorts As sNEO240EN_SERIAL_PORTS
        ''' <summary>
        ''' vcc and flexnetSlaves are serialized arrays, and both of their element types are marked
        ''' Serializable.
        ''' </summary>
        Public vcc() As sNEO240EN_VCC_DEVICE
        Public flexnetSlaves() As sNEO240EN_FLEXNET_SLAVES_INFO
        Public flexnetSlaveConfig As sNEO240EN_FLEXNET_SLAVES_CONFIG
        Public zm_ex As sT_ZONE_MANAGER_EX
        ''' <summary>
        ''' sNEO240EN_SIME_INFO has no Serializable attribute. This NonSerialized mark is what
        ''' keeps serializing the whole configuration from throwing SerializationException, so
        ''' it has to stay.
        ''' </summary>
        <NonSerialized()> Public sime_info As sNEO240EN_SIME_INFO
        ''' <summary>
        ''' The same applies here, because sNEO240EN_ETX_COMM is not marked Serializable either.
        ''' </summary>
        <NonSerialized()> Public etx_comm As sNEO240EN_ETX_COMM
        <NonSerialized()> Public isl() As stNEO240EN_ISL_CHANNEL
        <NonSerialized()> Public playerSlots() As stNEO240EN_PLAYER_SLOT
    End Structure

    ''' <summary>
    ''' This structure is not marked Serializable. It can only sit in a serialized record behind
    ''' a NonSerialized field, as it does in sNEO240EN_NEO_CONFIG.
    ''' </summary>
    Public Structure sNEO240EN_SIME_INFO
        ''' <summary>
        ''' zonesCount and outputsCount are stored apart from the lengths of zones and outputs. A
        ''' loop bounded by a count alone can run past the array end and raise
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public zonesCount As UShort
        Public zones() As sNEO240EN_SIME_ZONE_STATUS
        Public outputsCount As UShort
        Public outputs() As sNEO240EN_SIME_OUTPUT_STATUS
    End Structure

    Public Structure sNEO240EN_SIME_ZONE_STATUS
        ''' <summary>
        ''' paramVer and id are UShorts, the same type as the zonesId entries in
        ''' sNEO240EN_ROUTE_FROM_SIME_DATA and simeId in sT_SOURCE_CN_STATUS. vum is an SByte.
        ''' </summary>
        Public paramVer As UShort
        Public id As UShort
        Public gain As SByte
        Public mute As Boolean
        Public localSrcId As UShort
        Public simeSrcId As UShort
        Public emgActive As Boolean
        Public fltActive As Boolean
        Public disActive As Boolean
        Public name As String
        Public desc As String
        Public vum As SByte
    End Structure

    Public Structure sNEO240EN_SIME_OUTPUT_STATUS
        ''' <summary>
        ''' zoneId is a UShort, the same type as sNEO240EN_SIME_ZONE_STATUS.id.
        ''' </summary>
        Public paramVer As UShort
        Public zoneId As UShort
    End Structure

    Public Structure sNEO240EN_ROUTE_FROM_SIME_DATA
        'Source data 
        Public src_isLocalSrc As Boolean
        ''' <summary>
        ''' src_id, src_bundle and the zonesId entries are UShorts, while src_channel is a Byte and
        ''' src_gain is an SByte. The record is not marked Serializable.
        ''' </summary>
        Public src_id As UShort
        Public src_bundle As UShort
        Public src_channel As Byte
        Public src_gain As SByte
        Public src_mute As Boolean
        ''' <summary>
        ''' src_prio uses the same ZM_SOURCE_PRIO_LEVELS enumeration as prioLevel in
        ''' sT_SOURCE_CN_STATUS, and it holds 0 in a new record.
        ''' </summary>
        Public src_prio As ZM_SOURCE_PRIO_LEVELS
        Public permanent_source As Boolean

        'Zones to which apply the source
        Public zonesId() As UShort
    End Structure

#Region "ACSI"
    ''' <summary>
    ''' devDataVersion, btnDataVersion, found, missing, conflict, prio and fwVer are not
    ''' serialized, and they reset to 0, False or Nothing after loading. addr, installed, type,
    ''' the boards and description are kept.
    ''' </summary>
    <Serializable()> _
    Public Structure sNEO240EN_ACSI_DEVICES_TABLE_INFO
        <NonSerialized()> Public devDataVersion As Short
        <NonSerialized()> Public btnDataVersion As Short
        Public addr As Byte
        Public installed As Boolean
        <NonSerialized()> Public found As Boolean
        <NonSerialized()> Public missing As Boolean
        <NonSerialized()> Public conflict As Boolean
        <NonSerialized()> Public prio As Byte
        Public type As Byte
        <NonSerialized()> Public fwVer As String
        ''' <summary>
        ''' mainBoard and extBoard are serialized, so sNEO240EN_ACSI_BOARD must be Serializable for
        ''' this record to save without SerializationException.
        ''' </summary>
        Public mainBoard As sNEO240EN_ACSI_BOARD
        Public extBoard() As sNEO240EN_ACSI_BOARD
        Public description As String
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_ACSI_DISCOVERED_INFO
        <NonSerialized()> Public devDataVersion As Short
        ''' <summary>
        ''' Unlike the table record, this one keeps prio and fwVer through serialization and drops
        ''' only devDataVersion. fwProgress is an SByte from -128 to 127.
        ''' </summary>
        Public addr As Byte
        Public prio As Byte
        Public type As Byte
        Public fwProgress As SByte
        Public fwNextVer As String
        Public word As Boolean
        Public fwVer As String
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_ACSI_FIRMWARE_UPDATE
        ''' <summary>
        ''' Both members are strings and stay Nothing until assigned.
        ''' </summary>
        Public fwVer As String
        Public fileName As String
    End Structure
#End Region

    <Serializable()>
    Public Structure sNEO240EN_VCC_DEVICE
        ''' <summary>
        ''' addr is a Byte and zoneId is a UShort, the same type as sT_ZONE_STATUS.id.
        ''' </summary>
        Public addr As Byte
        Public zoneId As UShort
        Public info As String
    End Structure

    <Serializable()> _
        Public Structure sNEO240EN_ETHERNET_CONFIG
        ''' <summary>
        ''' The four address arrays have no fixed length. System.Net.IPAddress built from one of
        ''' them needs exactly 4 or 16 bytes: any other length raises ArgumentException, and Nothing
        ''' raises ArgumentNullException.
        ''' </summary>
        Public ip() As Byte
        Public mask() As Byte
        Public gateway() As Byte
        Public dns() As Byte
        ''' <summary>
        ''' vlan_datos and vlan_audio are UInt16 values from 0 to 65535, and the record does not
        ''' narrow that range.
        ''' </summary>
        Public vlan_datos As UInt16
        Public vlan_audio As UInt16
    End Structure

    <Serializable()>
    Public Structure sNEO240EN_EVENTS_STATUS
        ''' <summary>
        ''' Each count is a Byte with a maximum of 255. The arrays next to them carry their own
        ''' lengths, and nothing in this record ties the counts to those lengths.
        ''' </summary>
        Public tCount As Byte
        Public cCount As Byte
        Public aCount As Byte
        Public eCount As Byte
        Public evacCount As Byte
        ''' <summary>
        ''' tActive holds Strings, the same type as sT_TRIGGER.code. cActive, eActive and
        ''' eInExecution hold Bytes, the same type as the condition and event ids.
        ''' </summary>
        Public tActive() As String
        Public cActive() As Byte
        Public eActive() As Byte
        Public eInExecution() As Byte
        Public tInstalled() As sT_TRIGGER
        Public cInstalled() As sT_CONDITION
        Public aInstalled() As sT_ACTION
        Public eInstalled() As sT_EVENT
    End Structure

    <Serializable()> _
            Public Structure sNEO240EN_EXTRA_INFO
        ''' <summary>
        ''' id is a UShort, wider than the Byte ids of triggers, conditions, actions and events.
        ''' type holds 0 in a new record.
        ''' </summary>
        Public type As ITEM_TYPE
        Public id As UShort
        Public name As String
        Public descr As String
    End Structure

    ''' <summary>
    ''' This record is not Serializable. The four counters are UShorts, so incrementing one past
    ''' 65535 raises OverflowException under the default overflow checking.
    ''' </summary>
    Public Structure sNEO240EN_FLEXNET_LINK_MONITOR_NODE
        Public rxUni As UShort
        Public rxBro As UShort
        Public txUni As UShort
        Public txBro As UShort
        Public pingErr As Byte
        Public dummy As Byte
    End Structure

    <Serializable()> _
        Public Structure sNEO240EN_FLEXNET_SLAVES_CONFIG
        ''' <summary>
        ''' masterIP follows the same length rules as the address arrays of
        ''' sNEO240EN_ETHERNET_CONFIG. linkedToAMaster and linkActive are separate flags that are
        ''' not tied to each other.
        ''' </summary>
        Public id As Byte
        Public firstOutputId As UInt16
        Public outputsCount As Byte
        Public linkedToAMaster As Boolean
        Public masterIP() As Byte
        Public linkActive As Boolean
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_FLEXNET_SLAVES_INFO
        Public id As Byte
        ''' <summary>
        ''' paramVer is a signed Short here but a UShort in the SIME status records. modelo, serial,
        ''' so_ver and ap_ver have the same names and types as in sNEO240EN_DEVICE_INFO.
        ''' </summary>
        Public paramVer As Short
        Public firstOutputId As UInt16
        Public outputsCount As Byte
        Public missing As Boolean
        Public modelCode As NEO_DEVICE_MODELS
        Public modelo As String
        Public serial As String
        Public so_ver As String
        Public ap_ver As String
        Public IP() As Byte
        Public Submask() As Byte
        Public Gateway() As Byte
        Public MAC() As Byte
    End Structure

    ''' <summary>
    ''' Only eq_bar is serialized. mute, linGain, vol, eq_enable, avc and hardClip read back as
    ''' False, 0 and zeroed structures after deserialization.
    ''' </summary>
    <Serializable()> _
            Public Structure sNEO240EN_IN_CHANNEL_CONFIG
        <NonSerialized()> Public mute As Boolean
        <NonSerialized()> Public linGain As Single
        <NonSerialized()> Public vol As SByte
        <NonSerialized()> Public eq_enable As Boolean
        Public eq_bar() As sNEO240EN_EQ_BAR
        <NonSerialized()> Public avc As sNEO240EN_AVC
        <NonSerialized()> Public hardClip As sNEO240EN_HARD_CLIP
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_PRIO_IN
        ''' <summary>
        ''' linearGain is a Single and volume_dB is a Short, and nothing here keeps the two
        ''' consistent.
        ''' </summary>
        Public linearGain As Single
        Public volume_dB As Short
    End Structure

    <Serializable()> _
        Public Structure sNEO240EN_MATRIX
        ''' <summary>
        ''' salida is an SByte array of unfixed length, and each entry is a signed value from -128
        ''' to 127.
        ''' </summary>
        Public salida() As SByte
    End Structure

    ''' <summary>
    ''' Only eq_bar is serialized. Every other field reads back as False, 0 or a zeroed
    ''' structure after deserialization.
    ''' </summary>
    <Serializable()> _
        Public Structure sNEO240EN_OUT_CHANNEL_CONFIG
        <NonSerialized()> Public mute As Boolean
        <NonSerialized()> Public vol As SByte
        <NonSerialized()> Public eq_enable As Boolean
        Public eq_bar() As sNEO240EN_EQ_BAR
        <NonSerialized()> Public loudness As sNEO240EN_LOUDNESS
        <NonSerialized()> Public limiter As sNEO240EN_LIMITER
        <NonSerialized()> Public slowLimiter As sNEO240EN_LIMITER
        <NonSerialized()> Public filter As sNEO240EN_FILTER
        <NonSerialized()> Public toneGen As sNEO240EN_TONE_GENERATOR
        <NonSerialized()> Public toneMix As sNEO240EN_TONE_MIXER
        <NonSerialized()> Public hardClip As sNEO240EN_HARD_CLIP
        <NonSerialized()> Public noiseMute As Boolean
        <NonSerialized()> Public linearGainOut As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_RECORD_OUT
        ''' <summary>
        ''' volume_dB is a Short here and in sNEO240EN_MONITOR_OUT.
        ''' </summary>
        Public routed As Boolean
        Public volume_dB As Short
    End Structure


    <Serializable()> _
    Public Structure sNEO240EN_MONITOR_OUT
        Public routed As Boolean
        Public volume_dB As Short
        Public toneFreq As Single
        Public toneEnabled As Boolean
        Public softClip As Single
        ''' <summary>
        ''' mute is a Byte from 0 to 255 here, not a Boolean as in the channel records.
        ''' </summary>
        Public mute As Byte
    End Structure

    ''' <summary>
    ''' This structure is not Serializable, and neither are its nested meter records, so none of
    ''' them can be placed in a serialized field without NonSerialized.
    ''' </summary>
    Public Structure sNEO240EN_VUMETERS
        ''' <summary>
        ''' The type does not fix the lengths of inCh, sense and outCh. toneDet and ac_mode are
        ''' single values stored beside them.
        ''' </summary>
        Public inCh() As sNEO240EN_InChannelVumeters
        Public sense() As sNEO240EN_SENSE
        Public toneDet As Single
        Public outCh() As sNEO240EN_OutChannelVumeters
        Public adc_adau() As Single
        Public adc_uC() As Single
        Public dc_on() As Boolean
        Public vBat() As Single
        Public ac_mode As UShort
        ''' <summary>
        ''' ac_F, ac_V, ac_I and ac_P are separate UShort arrays, and nothing keeps their lengths
        ''' equal. Using one index on all four can raise IndexOutOfRangeException on the shortest
        ''' array.
        ''' </summary>
        Public ac_F() As UShort
        Public ac_V() As UShort
        Public ac_I() As UShort
        Public ac_P() As UShort
    End Structure

    Public Structure sNEO240EN_InChannelVumeters
        Public peakA As Single
        Public rmsA As Single
        Public peakB As Single
    End Structure

    Public Structure sNEO240EN_OutChannelVumeters
        ''' <summary>
        ''' actFlag and actFlagSlow are Booleans stored beside the Single ratios, and the record
        ''' does not derive one from the other.
        ''' </summary>
        Public peakA As Single
        Public rmsA As Single
        Public actFlag As Boolean
        Public actRatio As Single

        Public rmsB As Single
        Public rmsBfilter As Single
        Public actFlagSlow As Boolean
        Public actRatioSlow As Single
    End Structure

    Public Structure sNEO240EN_SENSE
        ''' <summary>
        ''' readV, readI and readZ are three independent Singles, and nothing here computes readZ
        ''' from the other two.
        ''' </summary>
        Public readV As Single
        Public readI As Single
        Public readZ As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_SENSE_CONFIG
        ''' <summary>
        ''' The ADAU record holds these under sense, which is excluded from serialization, so both
        ''' gains read 0 after loading.
        ''' </summary>
        Public linGainV As Single
        Public linGainI As Single
    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_SERIAL_PORT_CONFIG
        ''' <summary>
        ''' All four settings are enumerations, so a new record holds 0 in each one, whether or not
        ''' the enumeration names a member with that value.
        ''' </summary>
        Public mode As SERIAL_MODES
        Public baud_rate As SERIAL_BAUD_RATES
        Public parity As SERIAL_PARITY
        Public stopBits As SERIAL_STOP_BITS
        Public workingInVccMode As Boolean
    End Structure

    <Serializable()> _
        Public Structure sNEO240EN_SERIAL_PORTS
        ''' <summary>
        ''' PA and VA are structure fields, not arrays, so neither can be Nothing. Each one starts
        ''' with 0 in every setting.
        ''' </summary>
        Public PA As sNEO240EN_SERIAL_PORT_CONFIG
        Public VA As sNEO240EN_SERIAL_PORT_CONFIG
    End Structure

    Public Structure sNEO240EN_SERIAL485_SELFTEST_RESULT
        ''' <summary>
        ''' The three error flags are independent, and test_error is not computed from the other two
        ''' here.
        ''' </summary>
        Public test_error As Boolean
        Public VA_to_PA_error As Boolean
        Public PA_to_VA_error As Boolean
        ''' <summary>
        ''' This record is not serializable. A new instance holds DateTime.MinValue here until a
        ''' result is stored.
        ''' </summary>
        Public lastExecution As DateTime
    End Structure

    ''' <summary>
    ''' Of this DSP state only inProc and outProc are serialized, and inside them only the EQ
    ''' bars. A saved configuration therefore brings back equalization, but not mute, volume,
    ''' AVC, limiters, clip, tone, matrix, record or monitor settings.
    ''' </summary>
    <Serializable()> _
        Public Structure sNEO240EN_ADAU_DEVICE
        Public inProc() As sNEO240EN_IN_CHANNEL_CONFIG
        <NonSerialized()> Public sense() As sNEO240EN_SENSE_CONFIG
        <NonSerialized()> Public toneDet As sNEO240EN_FILTER
        ''' <summary>
        ''' prioNetTxSource, prioActive and noiseType are raw Bytes, and all three reset to 0 after
        ''' loading.
        ''' </summary>
        <NonSerialized()> Public prioNetTxSource As Byte
        Public outProc() As sNEO240EN_OUT_CHANNEL_CONFIG
        <NonSerialized()> Public prioIn As sNEO240EN_PRIO_IN
        <NonSerialized()> Public recordOut As sNEO240EN_RECORD_OUT
        <NonSerialized()> Public monitorOut As sNEO240EN_MONITOR_OUT
        <NonSerialized()> Public matrix As sNEO240EN_MATRIX
        <NonSerialized()> Public prioActive As Byte
        <NonSerialized()> Public noiseType As Byte
    End Structure

    <Serializable()> _
    Public Structure sT_SOURCE_STATUS
        ''' <summary>
        ''' dataVer is a Byte in the source, zone and output status records, but a Short in
        ''' sT_ACTION, sT_AUDIO_RECORD, sT_CONDITION, sT_EVENT, sT_TRIGGER and sT_PRESET.
        ''' </summary>
        <NonSerialized()> Public dataVer As Byte
        Public id As Byte
        ''' <summary>
        ''' gain, gainVA and vum are SByte, so they hold whole numbers from -128 to 127.
        ''' Assigning 200 raises OverflowException under the default overflow checking.
        ''' </summary>
        Public gain As SByte
        Public mute As Boolean
        Public enhancer As Boolean
        Public equalizer As Boolean
        Public eventId As Byte
        Public name As String
        Public desc As String
        ''' <summary>
        ''' gainVA and gainVAenabled are saved together with gain, while vum resets to 0 after
        ''' loading.
        ''' </summary>
        Public gainVA As SByte
        Public gainVAenabled As Boolean
        <NonSerialized()> Public vum As SByte
    End Structure

    <Serializable()> _
    Public Structure sT_SOURCE_CN_STATUS
        <NonSerialized()> Public dataVer As Byte
        Public id As Byte
        ''' <summary>
        ''' cn_bundle is a UShort and cn_channel is a Byte, while cm2_ch is a signed Int32, so
        ''' cm2_ch can hold negative values that cn_channel cannot.
        ''' </summary>
        Public hidden As Boolean
        Public gain As SByte
        Public mute As Boolean
        Public permanent As Boolean
        ''' <summary>
        ''' prioLevel uses ZM_SOURCE_PRIO_LEVELS, a different enumeration from the
        ''' LIVE_SOURCES_PRIO_LEVELS used by sT_EX_LIVE_SOURCES.
        ''' </summary>
        Public prioLevel As ZM_SOURCE_PRIO_LEVELS
        Public cn_bundle As UShort
        Public cn_channel As Byte
        Public eventId As Byte
        Public name As String
        Public desc As String
        Public linked As Boolean
        Public cm2_ch As Int32
        Public simeId As UShort
        Public gainVA As SByte
        Public gainVAenabled As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_ZONE_STATUS
        <NonSerialized()> Public dataVer As Byte
        Public id As UInt16
        Public size As UInt16
        ''' <summary>
        ''' source and acsiSource are Bytes, while id and size are UInt16. effectiveSource is
        ''' excluded, so after loading it reads 0 while source keeps its saved value.
        ''' </summary>
        Public source As Byte
        <NonSerialized()> Public effectiveSource As Byte
        Public gain As SByte
        Public mute As Boolean
        Public disarmed As Boolean
        Public pttRouted As Boolean
        Public fltActive As Boolean
        Public emgActive As Boolean
        Public acsiSource As Byte
        Public eventId As Byte
        Public name As String
        Public desc As String
        Public gainVA As SByte
        Public gainVAenabled As Boolean
    End Structure

    <Serializable()> _
    Public Structure sT_OUTPUT_STATUS
        <NonSerialized()> Public dataVer As Byte
        Public id As UInt16
        Public gain As SByte
        Public mute As Boolean
        ''' <summary>
        ''' zone is a UInt16, the same type as sT_ZONE_STATUS.id, and bkpChannel is a UInt16 as
        ''' well.
        ''' </summary>
        Public zone As UInt16
        Public source As Byte
        Public loudness As Boolean
        Public equalizer As Boolean
        Public fltActive As Boolean
        Public emgActive As Boolean
        Public isBackupCh As Boolean
        Public swicthedToBkp As Boolean
        Public errorBkpSwitch As Boolean

        Public bkpChannel As UInt16
        Public eventId As Byte
        Public name As String
        Public desc As String

        ''' <summary>
        ''' The seven error flags are independent Booleans, and all of them are serialized.
        ''' </summary>
        Public errorLineA As Boolean
        Public errorLineB As Boolean
        Public errorLineOpenC As Boolean
        Public errorLineShortC As Boolean
        Public errorAmp As Boolean
        Public errorZMeas As Boolean
        Public errorLink As Boolean

        ''' <summary>
        ''' vum, batteryMode, localGain and zoneGain are excluded, so they read 0 or False after
        ''' loading while gain and the error flags keep their saved values.
        ''' </summary>
        <NonSerialized()> Public vum As SByte
        <NonSerialized()> Public batteryMode As Boolean
        <NonSerialized()> Public localGain As SByte
        <NonSerialized()> Public zoneGain As SByte
    End Structure

    <Serializable()> _
    Public Structure sT_EX_OUTPUT_STATUS
        ''' <summary>
        ''' Unlike the other status records, this dataVer has no NonSerialized mark, so it is
        ''' written and read back with the rest of the fields.
        ''' </summary>
        Public dataVer As Byte

        ''' <summary>
        ''' localId is a Byte while outputId is a UInt16, so the record keeps both a Byte and a
        ''' UInt16 identifier.
        ''' </summary>
        Public localId As Byte
        Public outputId As UInt16

        Public gain As SByte
        Public mute As Boolean
        Public loudness As Boolean
        Public equalizer As Boolean

        ''' <summary>
        ''' The zone and source fields use the same types as sT_ZONE_STATUS and sT_SOURCE_CN_STATUS.
        ''' The one exception is src_id, which is a UInt16 here but a Byte in the source status
        ''' records.
        ''' </summary>
        Public zone_id As UInt16
        Public zone_gain As SByte
        Public zone_mute As Boolean
        Public zone_disarmed As Boolean

        Public src_id As UInt16
        Public src_simeId As UInt16
        Public src_gain As SByte
        Public src_mute As Boolean
        Public src_cn_bundle As UInt16
        Public src_cn_channel As Byte

        Public isBackupCh As Boolean
        Public swicthedToBkp As Boolean
        Public errorBkpSwitch As Boolean
        Public bkpChannel As UInt16

        Public fltActive As Boolean
        Public emgActive As Boolean

        Public errorLineA As Boolean
        Public errorLineB As Boolean
        Public errorLineOpenC As Boolean
        Public errorLineShortC As Boolean
        Public errorZMeas As Boolean
        Public errorAmp As Boolean

        ''' <summary>
        ''' The four prio flags are independent Booleans, and nothing stops more than one mode flag
        ''' from being True at once. prio_gain is an SByte.
        ''' </summary>
        Public prio_enabled As Boolean
        Public prio_modeMuteOverride As Boolean
        Public prio_modeVolOverride As Boolean
        Public prio_modeVolOffset As Boolean
        Public prio_gain As SByte
    End Structure

    ''' <summary>
    ''' Records inside these arrays are structures. A For Each loop variable is a copy, so
    ''' changes to it are lost. Index into the array to change the stored element.
    ''' </summary>
    <Serializable()>
    Public Structure sT_ZONE_MANAGER
        ''' <summary>
        ''' sources and sources_cn are separate arrays of different record types, and nothing ties
        ''' their lengths or ids together.
        ''' </summary>
        Public sources() As sT_SOURCE_STATUS
        Public sources_cn() As sT_SOURCE_CN_STATUS
        Public outputs() As sT_OUTPUT_STATUS
        Public zones() As sT_ZONE_STATUS
        Public cnBroadcast As sNEO240EN_COBRANET_BROADCAST
    End Structure

    <Serializable()>
    Public Structure sNEO240EN_COBRANET_BROADCAST
        ''' <summary>
        ''' disabledSources holds Bytes, the same type as sT_SOURCE_STATUS.id. bundle is a UInt16
        ''' from 0 to 65535.
        ''' </summary>
        Public enable As Boolean
        Public dinamic As Boolean
        Public bundle As UInt16
        Public disabledSources() As Byte
        Public privateMode As Boolean
    End Structure

    <Serializable()>
    Public Structure sT_ZONE_MANAGER_EX
        ''' <summary>
        ''' audioTestBundle and liveSourceTxBundle are UInt16 values, and prioInVol is an SByte from
        ''' -128 to 127.
        ''' </summary>
        Public audioTestActive As Boolean
        Public audioTestBundle As UInt16
        Public prioInActive As Boolean
        Public prioInVol As SByte

        ''' <summary>
        ''' outputs and liveSources are arrays of unfixed length, and liveSourcesTest is a single
        ''' flag for the whole list.
        ''' </summary>
        Public outputs() As sT_EX_OUTPUT_STATUS
        Public liveSources() As sT_EX_LIVE_SOURCES
        Public liveSourcesTest As Boolean

        Public liveSourceTxEnabled As Boolean
        Public liveSourceTxBundle As UInt16
        Public liveSourceTxPrivateMode As Boolean
    End Structure

    <Serializable()>
    Public Structure sT_EX_LIVE_SOURCES
        Public overridesSysVol As Boolean
        ''' <summary>
        ''' volume is an SByte, and prioLevel holds 0 in a new record.
        ''' </summary>
        Public volume As SByte
        Public prioLevel As LIVE_SOURCES_PRIO_LEVELS
        Public txDisabled As Boolean
    End Structure

    ''' <summary>
    ''' This structure is not Serializable. Its NonSerialized mark inside sNEO240EN_NEO_CONFIG
    ''' is what allows the configuration to be saved.
    ''' </summary>
    Public Structure sNEO240EN_ETX_COMM
        Public dip_switch_status As Byte
        ''' <summary>
        ''' ports and vlans are arrays of unfixed length, and nothing here links a VLAN entry to a
        ''' port entry.
        ''' </summary>
        Public ports() As sNEO240EN_ETX_COMM_PORT
        Public vlans() As sNEO240EN_ETX_COMM_VLAN
    End Structure

    Public Structure sNEO240EN_ETX_COMM_VLAN
        ''' <summary>
        ''' table_index is a Byte and vlan_id is a UShort. The five member flags are independent, so
        ''' any set of ports can be marked, and the port record below repeats the same five flags.
        ''' </summary>
        Public table_index As Byte
        Public vlan_id As UShort
        Public port_A_member As Boolean
        Public port_B_member As Boolean
        Public port_X_member As Boolean
        Public port_MCU_member As Boolean
        Public port_DSP_member As Boolean
    End Structure

    Public Structure sNEO240EN_ETX_COMM_PORT
        ''' <summary>
        ''' port_id holds 0 in a new record. def_vlan is a UInt16, the same type as vlan_id.
        ''' </summary>
        Public port_id As ETX_COMM_PORTS
        Public link As Boolean
        Public enabled As Boolean
        Public tag_insert As Boolean
        Public tag_remove As Boolean
        Public filter_enable As Boolean
        Public discard_non_pvid As Boolean
        Public port_A_member As Boolean
        Public port_B_member As Boolean
        Public port_X_member As Boolean
        Public port_MCU_member As Boolean
        Public port_DSP_member As Boolean
        Public def_vlan As UInt16

    End Structure

    <Serializable()> _
    Public Structure sNEO240EN_SYS_STATUS
        ''' <summary>
        ''' Each status flag is a separate serialized Boolean. Nothing in the record ties the
        ''' EMG_From or EMG_Source flags to EMG_Active, so any mix can be stored.
        ''' </summary>
        Public EMG_Active As Boolean
        Public FLT_Active As Boolean
        Public DIS_Active As Boolean
        Public Test_Mode As Boolean
        Public EMG_From_FR As Boolean
        Public EMG_From_ECI As Boolean
        Public EMG_From_Event As Boolean
        Public EMG_From_NET As Boolean

        Public EMG_Source_EMIC As Boolean
        Public EMG_Source_EVAC As Boolean
        Public EMG_Source_ALERT As Boolean
        Public EMG_Beep_Active As Boolean
        Public FLT_Beep_Active As Boolean
        Public ACSI_Mode As Boolean
        Public Record_Playing As Boolean
    End Structure

#End Region

#Region "Types"
    ''' <summary>
    ''' Being Private, this record can be used only inside NEO240EN, across all of its partial
    ''' declarations, and it has no Serializable mark. Nothing here ties Size to Data.Length.
    ''' </summary>
    Private Structure sNEO240EN_Protocolo
        Public Size As UShort
        Public Command As UShort
        Public RW As Byte
        Public CheckSum As Byte
        Public Data() As Byte

    End Structure

    ''' <summary>
    ''' nIntentos and WaitUntilRetry are Bytes, so incrementing either one past 255 raises
    ''' OverflowException under the default overflow checking.
    ''' </summary>
    Private Structure sNEO240EN_COMM
        ''' <summary>
        ''' timestamp and lastCmdTimestamp hold DateTime.MinValue until assigned. cid is a UShort,
        ''' lastCmdFootprint is a ULong, and Comando has no fixed length.
        ''' </summary>
        Public timestamp As DateTime
        Public cid As UShort
        Public Comando() As Byte
        Public nIntentos As Byte
        ''' <summary>
        ''' Busy and Denied are independent flags, and the record allows both to be True.
        ''' </summary>
        Public Busy As Boolean
        Public Denied As Boolean
        Public WaitUntilRetry As Byte
        Public lastCmdFootprint As ULong
        Public lastCmdTimestamp As DateTime
    End Structure
#End Region

End Class
