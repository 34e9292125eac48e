' Runs file transfers between this host and a NEO device over UDP, and prepares audio files for
' upload. The two start functions check connection, emergency and busy state, open the local file,
' reset the shared transfer state held in th, send a write request and start a timer with its own
' elapsed handler. udpFileBuildNextFrame then turns th.currSending into the next data frame, which
' it stores in th.frame. Ack, nack and delete each send one command; the local abort clears th
' under th.fileMutex and then sends an abort command if connected. The audio helpers check WAV and
' MP3 format and duration, and rewrite 24- or 32-bit WAV samples as 16-bit.
Imports System.Timers
Imports System.Threading
Imports MELDAREL.Tools
Imports System.IO
Imports NAudio.Wave


Partial Public Class NEO240EN




    ''' <summary>
    ''' The destination name defaults to the input path's file name without its folder, so
    ''' "C:\fw\x.bin" is stored on the device as "x.bin"; all checks and the send happen in the
    ''' five-argument overload.
    ''' </summary>
    Private Function foUdpFileStartWrite(ByVal inputFile As String, ByVal sdId As Byte, Optional ByVal fwUpdate As Boolean = False, Optional ByVal internalOpCode As FILE_INTERNAL_OP_CODE = FILE_INTERNAL_OP_CODE.NONE) As Collection
        Return foUdpFileStartWrite(inputFile, Path.GetFileName(inputFile), sdId, fwUpdate, internalOpCode)
    End Function

    ''' <summary>
    ''' Starts an upload by sending the write request only; OK means the request was sent and the
    ''' timer started, not that the file has arrived. Returns before the stream is opened leave th
    ''' untouched, so a rejected call does not disturb a running transfer.
    ''' </summary>
    Private Function foUdpFileStartWrite(ByVal inputFile As String, ByVal destFile As String, ByVal sdId As Byte, Optional ByVal fwUpdate As Boolean = False, Optional ByVal internalOpCode As FILE_INTERNAL_OP_CODE = FILE_INTERNAL_OP_CODE.NONE) As Collection
        Try
            Dim filenameNew As String
            Dim fwUpdateOldAodFirmware As Boolean = False
            Dim detectedDeviceModel As NEO_DEVICE_MODELS
            'check for invalid transmission conditions
            '-----------------------------------------
            If Not Connected Then
                Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
            End If
            ' An active emergency blocks uploads unless EnableAllActionsInEMG is set.
            If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
            ' A transfer in either direction marks the shared state th as busy, so these functions
            ' run one transfer at a time.
            If th.sending Or th.recieving Then
                Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
            End If
            If inputFile Is Nothing Then
                Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            End If
            If File.Exists(inputFile) = False Then
                Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            End If
            filenameNew = destFile
            ' ACSI firmware always goes under a fixed device name, whatever destFile says, unless
            ' the old-firmware branch below replaces it.
            If sdId = SD_CARDS.ETX_ACSI_FW Then
                filenameNew = "acsifw.bin"
            End If
            ' Older device firmware expects the new image under fixed names: a file whose model is
            ' recognised goes to the ETX card as etx.bin, and any other goes to the PIC card as
            ' fw.bin. This runs after the ACSI rename, so it can override both name and sdId, and
            ' it sets compatibility mode either way.
            If fwUpdate And neo.deviceInfo.etxFwVer < 103 Then  'Special code to update older firmware versions prior to V1.03 (EAOD 1.03)
                detectedDeviceModel = fGetNeoModelFromFirmwareFile(inputFile)
                If detectedDeviceModel <> NEO_DEVICE_MODELS.UNKNOWN Then
                    filenameNew = "etx.bin"
                    sdId = SD_CARDS.ETX
                    fwUpdateOldAodFirmware = True
                Else
                    filenameNew = "fw.bin"
                    sdId = SD_CARDS.PIC
                    fwUpdateOldAodFirmware = True
                End If
            End If

            ' Checked after the renames, so the length of the name actually sent is what counts.
            If filenameNew.Length > FILE_NAME_NEO_MAX_LEN Then                     'check for long filenames
                Return NEO_EXIT(NEO_RESULT.ERROR_FILENAME_TOO_LONG)
            End If
            ' Clears references left by a previous transfer before the new values are stored.
            If th.timer IsNot Nothing Then th.timer = Nothing
            If th.fs IsNot Nothing Then th.fs = Nothing
            If th.filename IsNot Nothing Then th.filename = Nothing
            If th.filepath IsNot Nothing Then th.filepath = Nothing

            'Open and get file data
            th.fs = File.OpenRead(inputFile)
            ' The size limit is checked on the opened stream; on failure the stream is closed and
            ' th.sending is still False, so no transfer is marked as running.
            If th.fs.Length > FILE_MAX_LENGHT_BYTES Then
                th.fs.Close()
                th.fs = Nothing
                Return NEO_EXIT(NEO_RESULT.ERROR_FILE_SIZE_TOO_LONG)        'check for oversized files
            End If
            th.filename = filenameNew
            th.filepath = inputFile
            th.filesize = th.fs.Length

            'Set transfer state machine parameters
            th.targetDevice = sdId
            ' From here on th describes the new outgoing transfer; currSending starts at 1 because
            ' frame numbers are one-based, matching the seek offset (currSending - 1) *
            ' UDP_FILE_FRAME_SIZE in udpFileBuildNextFrame.
            th.sending = True
            th.recieving = False
            th.aborted = False
            th.transferAccepted = False
            th.firmwareUpdating = fwUpdate
            th.fwUpdateCompatibilityMode = fwUpdateOldAodFirmware
            th.timeout = UDP_FILE_TIMEOUT
            th.currSending = 1
            th.lastReceived = &H0
            th.lastBuilt = &H0
            ' Rounds the count up to whole frames: when the stored quotient times the frame size
            ' falls short of filesize, one more frame is added for the partial tail, so a file of
            ' two full frames plus a few bytes needs three.
            th.nFrames = th.filesize / UDP_FILE_FRAME_SIZE
            If th.nFrames * UDP_FILE_FRAME_SIZE < th.filesize Then
                th.nFrames = th.nFrames + 1
            End If
            th.progress = 0
            th.startTime = Date.Now
            th.isAudioFile = False
            th.audioFileDesc = ""
            th.audioFileName = ""
            th.retries = 0
            ' Plain uploads clear the audio and ACSI fields so that values from a previous
            ' transfer are not reused.
            th.acsiUpdateAddrs = Nothing
            th.acsiUpdateFileName = String.Empty
            th.internalOpCode = internalOpCode

            'Prepare frame data
            Dim FrameData(filenameNew.Length + 7) As Byte
            ' Request layout: byte 0 is the target card, bytes 1-2 the frame count, bytes 3-6 the
            ' file size (host byte order from BitConverter), then one byte per name character and
            ' a zero terminator. For "fw.bin" the array has 14 bytes, with the name at 7-12 and
            ' the zero at 13.
            FrameData(0) = sdId
            Array.Copy(BitConverter.GetBytes(th.nFrames), 0, FrameData, 1, 2)
            Array.Copy(BitConverter.GetBytes(th.filesize), 0, FrameData, 3, 4)
            For i As Integer = 0 To filenameNew.Length - 1
                FrameData(i + 7) = AscW(filenameNew(i))
            Next
            FrameData(FrameData.Length - 1) = 0

            'Send data to NEO device
            th.frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_WRITE, UDP_FILE, FrameData)
            ' The request stays in th.frame as well as being sent.
            sckUnicast.SendData(th.frame)
            FrameData = Nothing

            'Raise the timer event
            th.timer = New Timers.Timer(UDP_FILE_TIMER_PERIOD)
            ' The timer is created after the request is sent and th is filled, so its elapsed
            ' handler sees the new transfer state.
            AddHandler th.timer.Elapsed, AddressOf foUdpFileStartWriteTimeOutEvent
            th.timer.Start()
            Return NEO_EXIT(NEO_RESULT.OK)
        Catch ex As Exception
            If th.timer IsNot Nothing Then
                th.timer.Stop()
                th.timer = Nothing
            End If
            If th.fs IsNot Nothing Then
                th.fs.Close()
                th.fs = Nothing
            End If
            th.sending = False
            th.recieving = False
            Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
        End Try
    End Function

    ''' <summary>
    ''' Audio variant of the upload start: the same checks and state setup as foUdpFileStartWrite
    ''' without the firmware renames, plus a record name and description appended to the request.
    ''' With On Error Resume Next, a failing statement is skipped and execution carries on with the
    ''' following one.
    ''' </summary>
    Private Function foUdpFileStartWriteAudioFile(ByVal inputFile As String, ByVal destFile As String, ByVal sdId As Byte, ByVal name As String, ByVal desc As String) As Collection
        On Error Resume Next
        Dim filenameNew As String
        Dim FrameData() As Byte
        Dim k As Integer
        Dim i As Integer
        'check for invalid transmission conditions
        '-----------------------------------------
        If Not Connected Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)

        ' A Nothing name or description is treated as empty, so each is still sent as at least a
        ' zero terminator.
        If name Is Nothing Then name = String.Empty
        If desc Is Nothing Then desc = String.Empty
        ' Name and description limits are checked before the busy check, so these errors are
        ' reported even while a transfer runs.
        If name.Length > MAX_AUDIO_RECORD_NAME_LEN Then Return NEO_EXIT(NEO_RESULT.ERROR_NAME_TOO_LONG)
        If desc.Length > MAX_AUDIO_RECORD_DESC_LEN Then Return NEO_EXIT(NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG)

        If th.sending Or th.recieving Then Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        If inputFile Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        If File.Exists(inputFile) = False Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        filenameNew = destFile
        ' Only destFile is used for the device name here, and the length check applies to it
        ' directly.
        If destFile.Length > FILE_NAME_NEO_MAX_LEN Then Return NEO_EXIT(NEO_RESULT.ERROR_FILENAME_TOO_LONG)      'check for long filenames
        If th.timer IsNot Nothing Then th.timer = Nothing
        If th.fs IsNot Nothing Then th.fs = Nothing
        If th.filename IsNot Nothing Then th.filename = Nothing
        If th.filepath IsNot Nothing Then th.filepath = Nothing

        'Open and get file data
        th.fs = File.OpenRead(inputFile)
        If th.fs.Length > FILE_MAX_LENGHT_BYTES Then
            th.fs.Close()
            th.fs = Nothing
            Return NEO_EXIT(NEO_RESULT.ERROR_FILE_SIZE_TOO_LONG)        'check for oversized files
        End If
        th.filename = filenameNew
        th.filepath = inputFile
        th.filesize = th.fs.Length

        'Set transfer state machine parameters
        th.targetDevice = sdId
        th.sending = True
        th.recieving = False
        th.aborted = False
        th.transferAccepted = False
        th.firmwareUpdating = False
        th.fwUpdateCompatibilityMode = False
        th.timeout = UDP_FILE_TIMEOUT
        th.currSending = 1
        th.lastReceived = &H0
        th.lastBuilt = &H0
        th.nFrames = th.filesize / UDP_FILE_FRAME_SIZE
        If th.nFrames * UDP_FILE_FRAME_SIZE < th.filesize Then
            th.nFrames = th.nFrames + 1
        End If
        th.progress = 0
        th.startTime = Date.Now
        ' Marks the transfer as an audio record and keeps its name and description in th; the op
        ' code is fixed to AUDIO_RECORD_TX.
        th.isAudioFile = True
        th.audioFileDesc = desc
        th.audioFileName = name
        th.retries = 0
        th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX

        'Prepare frame data
        ReDim FrameData(filenameNew.Length + 7)
        FrameData(0) = sdId
        Array.Copy(BitConverter.GetBytes(th.nFrames), 0, FrameData, 1, 2)
        Array.Copy(BitConverter.GetBytes(th.filesize), 0, FrameData, 3, 4)
        For i = 0 To filenameNew.Length - 1
            FrameData(i + 7) = AscW(filenameNew(i))
        Next
        FrameData(FrameData.Length - 1) = 0

        'Add audio data to message
        k = FrameData.Length
        ReDim Preserve FrameData(FrameData.Length + name.Length + desc.Length + 1)
        'Add name
        If name.Length >= 1 Then
            For i = 0 To name.Length - 1
                FrameData(i + k) = AscW(name.Chars(i))
            Next i
        End If
        k = k + name.Length
        FrameData(k) = 0
        k = k + 1
        'Add description
        If desc.Length >= 1 Then
            For i = 0 To desc.Length - 1
                FrameData(i + k) = AscW(desc.Chars(i))
            Next i
        End If
        k = k + desc.Length
        FrameData(k) = 0
        k = k + 1

        'Send data to NEO device
        th.frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_WRITE, UDP_FILE, FrameData)
        sckUnicast.SendData(th.frame)
        FrameData = Nothing

        'Raise the timer event
        th.timer = New Timers.Timer(UDP_FILE_TIMER_PERIOD)
        ' Uses the audio timeout handler rather than foUdpFileStartWriteTimeOutEvent.
        AddHandler th.timer.Elapsed, AddressOf foUdpFileStartWriteAudioFileTimeOutEvent
        th.timer.Start()
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Builds, but does not send, the data frame for th.currSending and leaves it in th.frame.
    ''' th.lastBuilt equals currSending only when building succeeded and is 0 otherwise, so it shows
    ''' whether th.frame holds that frame.
    ''' </summary>
    Private Sub udpFileBuildNextFrame()
        On Error GoTo Err_Proc              'Enable error handling

        ' Static flag kept across calls; a call that arrives while another is still building
        ' returns at once without touching th.
        Static State As Boolean = False
        'State: a static variable to store if an operation is Already executing
        If State Then Exit Sub       'Exits the sub if an operation is alread executing therefore blocking a seccond call untill the firs one is not completed
        State = True

        Dim FrameData() As Byte
        Dim nbytes As UInt16


        ' Every frame but the last carries UDP_FILE_FRAME_SIZE bytes and the last carries the
        ' remainder, so a file of two full frames plus 100 bytes gives nFrames 3 and a 100-byte
        ' third frame.
        If th.currSending < th.nFrames Then    'If not last frame
            nbytes = UDP_FILE_FRAME_SIZE
        Else
            nbytes = th.filesize - UDP_FILE_FRAME_SIZE * (th.nFrames - 1)
        End If
        th.lastBuilt = 0
        ' Layout: bytes 0-1 hold the frame number, bytes 2-3 the frame count, then nbytes of file
        ' data from offset 4, so the array has nbytes + 4 bytes.
        ReDim FrameData(nbytes + 3)
        Array.Copy(BitConverter.GetBytes(th.currSending), 0, FrameData, 0, 2)
        Array.Copy(BitConverter.GetBytes(th.nFrames), 0, FrameData, 2, 2)
        ' Frames are one-based, so frame n starts at byte (n - 1) * UDP_FILE_FRAME_SIZE; the
        ' absolute seek lets the same frame be rebuilt for a resend.
        th.fs.Seek((th.currSending - 1) * UDP_FILE_FRAME_SIZE, SeekOrigin.Begin)
        th.fs.Read(FrameData, 4, nbytes)
        th.frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_DATA, UDP_FILE, FrameData)
        th.lastBuilt = th.currSending
        State = False
        Exit Sub

' On any error the built-frame marker stays 0 and the guard is released, so the next call can run.
Err_Proc:
        th.lastBuilt = 0
        State = False
    End Sub

    ''' <summary>
    ''' Sends the two-byte number of the frame being acknowledged; because of On Error Resume Next
    ''' the result is OK even if the send fails.
    ''' </summary>
    Private Function foUdpFileSendAck(ByVal nFrame As UInt16) As Collection
        On Error Resume Next
        Dim frame() As Byte
        Dim data(1) As Byte

        data = BitConverter.GetBytes(nFrame)
        frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_ACK, UDP_FILE, data)
        sckUnicast.SendData(frame)
        frame = Nothing
        data = Nothing
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Same two-byte payload as foUdpFileSendAck, sent under the NACK command.
    ''' </summary>
    Private Function foUdpFileSendNack(ByVal nFrame As UInt16) As Collection
        On Error Resume Next
        Dim frame() As Byte
        Dim data(1) As Byte

        data = BitConverter.GetBytes(nFrame)
        frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_NACK, UDP_FILE, data)
        sckUnicast.SendData(frame)
        frame = Nothing
        data = Nothing
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Cancels the local side of any transfer, then tells a connected device to abort. The reset
    ''' runs under th.fileMutex, and the deletions read th.recieving and th.sending before the reset
    ''' clears them, so they must stay ahead of it.
    ''' </summary>
    Private Function foUdpFileAbortTransfers_Local() As Collection
        On Error Resume Next
        Dim frame As Byte()

        th.fileMutex.WaitOne()
        If th.timer IsNot Nothing Then th.timer.Stop()
        If th.fs IsNot Nothing Then
            th.fs.Close()
        End If
        ' For a receive, th.filepath is combined as a folder with the temporary file name and that
        ' file is removed; for an outgoing firmware update, the file at th.filepath is deleted,
        ' and the start functions set that path to the local source file.
        If th.recieving And th.filepath IsNot Nothing Then TryDeleteFile(Path.Combine(th.filepath, UDP_FILE_LOCAL_TEMP_FILENAME))
        If th.sending And th.firmwareUpdating And th.filepath IsNot Nothing Then TryDeleteFile(th.filepath)
        th.timer = Nothing
        th.fs = Nothing
        th.filename = Nothing
        th.filepath = Nothing
        th.recieving = False
        th.sending = False
        th.timeout = 0
        th.nFrames = 0
        th.currSending = 0
        th.lastReceived = &H0
        th.lastBuilt = &H0
        th.progress = 0
        th.retries = 0
        th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE
        ' The mutex is released before the abort command is sent, so the network call happens
        ' outside the lock.
        th.fileMutex.ReleaseMutex()

        'Send data to NEO device
        If Connected Then
            ' The abort command carries no payload; when not connected, only the local state is
            ' reset.
            frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_ABORT, UDP_FILE, Nothing)
            sckUnicast.SendData(frame)
            frame = Nothing
        End If

        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Asks the device to delete a file from card sdId; the reply is not awaited here.
    ''' </summary>
    Private Function foUdpFileDelete(ByVal filename As String, ByVal sdId As Byte) As Collection
        On Error Resume Next
        Dim data() As Byte
        Dim frame() As Byte
        Dim i As Integer
        'check for invalid transmission conditions
        '-----------------------------------------
        If Not Connected Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)

        ' The two recording files, compared case-insensitively, can be deleted only when
        ' EnableAllActionsInEMG is set, whether or not an emergency is active.
        If filename.ToUpper = "REC_AL.WAV" Or filename.ToUpper = "REC_EM.WAV" Then
            If Not EnableAllActionsInEMG Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION)
        End If
        If filename Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        If filename.Length > FILE_NAME_NEO_MAX_LEN Then Return NEO_EXIT(NEO_RESULT.ERROR_FILENAME_TOO_LONG)

        ' Payload: byte 0 is the card id, then one byte per character and a zero terminator;
        ' "x.wav" gives 7 bytes, with the name at 1-5 and the zero at 6.
        ReDim data(filename.Length + 1)
        For i = 0 To filename.Length - 1
            data(i + 1) = AscW(filename.Chars(i))
        Next
        data(data.Length - 1) = 0
        data(0) = sdId

        'Send data to NEO device
        frame = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_UDP_FILE_DELETE, UDP_FILE, data)
        sckUnicast.SendData(frame)
        data = Nothing
        frame = Nothing
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function

    ''' <summary>
    ''' Accepts only .mp3 or .wav files that open as PCM with 16, 24 or 32 bits per sample, at most
    ''' two channels and at most ten minutes; any other extension falls through with validFile
    ''' False. Format failures return ERROR_INVALID_AUDIO_FORMAT and an over-long file returns
    ''' ERROR_FILE_SIZE_TOO_LONG.
    ''' </summary>
    Private Function foCheckValidInputAudioFile(ByVal filePath As String) As Collection
        Dim extension As String
        Dim maxDuration As TimeSpan
        Dim validFile As Boolean
        Dim validLength As Boolean
        validFile = False
        validLength = False
        maxDuration = New TimeSpan(0, 10, 0)

        If filePath Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
        ' Paths shorter than four characters are rejected before the file system is asked.
        If filePath.Length < 4 Then Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
        If File.Exists(filePath) = False Then Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)

        'Check for audio format
        extension = Path.GetExtension(filePath).ToLower
        If extension = ".mp3" Then
            Dim audioReader As Mp3FileReader = Nothing
            Try
                audioReader = New Mp3FileReader(filePath)
                ' Each failed check jumps to the close label, so the reader is closed on every
                ' path, including after an exception.
                If audioReader.WaveFormat.Encoding <> WaveFormatEncoding.Pcm Then
                    validFile = False
                    validLength = False
                    GoTo closeAndReturn
                End If
                If Not (audioReader.WaveFormat.BitsPerSample = 16) And Not (audioReader.WaveFormat.BitsPerSample = 24) And Not (audioReader.WaveFormat.BitsPerSample = 32) Then
                    validFile = False
                    validLength = False
                    GoTo closeAndReturn
                End If
                If audioReader.WaveFormat.Channels > 2 Then
                    validFile = False
                    validLength = False
                    GoTo closeAndReturn
                End If
                validFile = True
                ' Duration is checked only after the format has passed; exactly ten minutes is
                ' still accepted.
                validLength = If(audioReader.TotalTime <= maxDuration, True, False)
            Catch ex As Exception
                validFile = False
                validLength = False
            End Try
closeAndReturn:
            If audioReader IsNot Nothing Then audioReader.Close()
            audioReader = Nothing

        ElseIf extension = ".wav" Then
            ' Same checks as the MP3 branch, using WaveFileReader.
            Dim audioReader As WaveFileReader = Nothing
            Try
                audioReader = New WaveFileReader(filePath)
                If audioReader.WaveFormat.Encoding <> WaveFormatEncoding.Pcm Then
                    validFile = False
                    validLength = False
                    GoTo closeAndReturn2
                End If
                If Not (audioReader.WaveFormat.BitsPerSample = 16) And Not (audioReader.WaveFormat.BitsPerSample = 24) And Not (audioReader.WaveFormat.BitsPerSample = 32) Then
                    validFile = False
                    validLength = False
                    GoTo closeAndReturn2
                End If
                If audioReader.WaveFormat.Channels > 2 Then
                    validFile = False
                    validLength = False
                    GoTo closeAndReturn2
                End If
                validFile = True
                validLength = If(audioReader.TotalTime <= maxDuration, True, False)
            Catch ex As Exception
                validFile = False
                validLength = False
            End Try
closeAndReturn2:
            If audioReader IsNot Nothing Then audioReader.Close()
            audioReader = Nothing
        End If

        If Not validFile Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_AUDIO_FORMAT)
        If Not validLength Then Return NEO_EXIT(NEO_RESULT.ERROR_FILE_SIZE_TOO_LONG)
        Return NEO_EXIT(NEO_RESULT.OK)
    End Function


    ''' <summary>
    ''' A stricter check than foCheckValidInputAudioFile: true only for a .wav file that is PCM at
    ''' expectedSampleRate with 16-bit samples and BlockAlign 2, that is, one 16-bit channel per
    ''' frame. A missing file, another extension or any exception gives False, and the reader is
    ''' closed whenever it was opened.
    ''' </summary>
    Private Function fCheckValidWavFile(ByVal filePath As String, ByVal expectedSampleRate As UInt16) As Boolean
        Dim reader As WaveFileReader = Nothing
        Dim validFile As Boolean = True
        Try
            If Not Path.GetExtension(filePath).ToLower = ".wav" Then Return False
            If Not File.Exists(filePath) Then Return False

            reader = New WaveFileReader(filePath)
            If reader.WaveFormat.Encoding <> WaveFormatEncoding.Pcm Then validFile = False
            If reader.WaveFormat.SampleRate <> expectedSampleRate Then validFile = False
            If reader.WaveFormat.BitsPerSample <> 16 Then validFile = False
            If reader.WaveFormat.BlockAlign <> 2 Then validFile = False
            ' Any extra RIFF chunk whose StreamPosition is below the reader's Length marks the
            ' file invalid; chunks at or beyond that value are allowed.
            If reader.ExtraChunks IsNot Nothing Then
                For Each chunk As RiffChunk In reader.ExtraChunks
                    If chunk.StreamPosition < reader.Length Then validFile = False
                Next
            End If
        Catch ex As Exception
            validFile = False
        End Try
        If reader IsNot Nothing Then reader.Close()
        reader = Nothing
        Return validFile
    End Function

    ''' <summary>
    ''' Rewrites a PCM WAV of 16, 24 or 32 bits and one or two channels as 16-bit PCM in outputFile,
    ''' with the same sample rate and channel count. The whole converted audio is held in memory
    ''' first, and the output is written only after all input has been read. Returns False on bad
    ''' arguments, an unsupported format or any exception.
    ''' </summary>
    Private Function fConvertWavSamplesTo16bits(ByVal inputFile As String, ByVal outputFile As String) As Boolean
        Dim sampleBuffer() As Byte
        Dim bytesPerSample As UInt16
        Dim secondChannelOffset As UInt16
        Dim len As UInt64
        Dim compatibleWaveProvider As WaveFileReader = Nothing
        Dim operationSuccess As Boolean
        Dim transcodedBuffer() As Byte
        Dim compatibleWaveFile As WaveFileWriter = Nothing
        Dim w As WaveFormat
        Dim i As Long


        If inputFile Is Nothing Then Return False
        If outputFile Is Nothing Then Return False
        If outputFile.Length < 4 Then Return False
        If inputFile.Length < 4 Then Return False
        ' Input and output must differ, compared case-insensitively, because an existing output
        ' file is deleted before writing.
        If inputFile.ToLower = outputFile.ToLower Then Return False

        If Not IO.File.Exists(inputFile) Then Return False

        operationSuccess = False
        sampleBuffer = {}
        transcodedBuffer = {}
        len = 0
        secondChannelOffset = 0
        Try
            compatibleWaveProvider = New WaveFileReader(inputFile)
            If compatibleWaveProvider.WaveFormat.Encoding <> WaveFormatEncoding.Pcm Then
                operationSuccess = False
                GoTo closeReader
            End If
            If Not (compatibleWaveProvider.WaveFormat.BitsPerSample = 16) And Not (compatibleWaveProvider.WaveFormat.BitsPerSample = 24) And Not (compatibleWaveProvider.WaveFormat.BitsPerSample = 32) Then
                operationSuccess = False
                GoTo closeReader
            End If
            If compatibleWaveProvider.WaveFormat.Channels > 2 Then
                operationSuccess = False                'Audio files with more than two channels are not supported
                GoTo closeReader
            End If

            ReDim sampleBuffer(compatibleWaveProvider.WaveFormat.BlockAlign - 1)
            ' Two bytes per channel per sample frame; SampleCount counts frames, so a 1000-frame
            ' stereo file needs 4000 bytes.
            ReDim transcodedBuffer((compatibleWaveProvider.WaveFormat.Channels * compatibleWaveProvider.SampleCount * 2) - 1)
            ' Half of BlockAlign is where the second channel's sample starts in a stereo frame;
            ' for mono the value is not used.
            secondChannelOffset = sampleBuffer.Length / 2
            ' bytesPerSample is the byte width of one bytesPerSample: 2, 3 or 4 for the accepted 16, 24 and 32
            ' bits.
            bytesPerSample = compatibleWaveProvider.WaveFormat.BitsPerSample / 8
            If compatibleWaveProvider.WaveFormat.BitsPerSample Mod 8 > 0 Then bytesPerSample = bytesPerSample + 1

            ' Each iteration reads one frame of BlockAlign bytes.
            For i = 1 To compatibleWaveProvider.SampleCount
                compatibleWaveProvider.Read(sampleBuffer, 0, compatibleWaveProvider.WaveFormat.BlockAlign)
                ' Samples are little-endian, so the two most significant bytes are the last
                ' two of each sample; 24- and 32-bit samples lose their low bytes and 16-bit
                ' ones are copied unchanged. Example: 24-bit stereo has BlockAlign 6 and
                ' secondChannelOffset 3, so left takes bytes 1-2 and right bytes 4-5.
                transcodedBuffer(len) = sampleBuffer(bytesPerSample - 2)
                transcodedBuffer(len + 1) = sampleBuffer(bytesPerSample - 1)
                len = len + 2
                If compatibleWaveProvider.WaveFormat.Channels > 1 Then
                    transcodedBuffer(len) = sampleBuffer(secondChannelOffset + bytesPerSample - 2)
                    transcodedBuffer(len + 1) = sampleBuffer(secondChannelOffset + bytesPerSample - 1)
                    len = len + 2
                End If
            Next
            ' The output is replaced only after all input has been converted.
            If File.Exists(outputFile) Then File.Delete(outputFile)
            len = 0
            ReDim sampleBuffer((2 * compatibleWaveProvider.WaveFormat.Channels) - 1)

            ' The output format keeps the input sample rate and channel count; only the sample
            ' width becomes 16 bits.
            w = New WaveFormat(CUShort(compatibleWaveProvider.WaveFormat.SampleRate), 16, compatibleWaveProvider.WaveFormat.Channels)
            compatibleWaveFile = New WaveFileWriter(outputFile, w)
            For i = 1 To compatibleWaveProvider.SampleCount
                ' Writes one converted frame of 2 * Channels bytes per iteration, stepping through
                ' transcodedBuffer in the order it was filled.
                compatibleWaveFile.Write(transcodedBuffer, len, 2 * compatibleWaveProvider.WaveFormat.Channels)
                len = len + (2 * compatibleWaveProvider.WaveFormat.Channels)
            Next
            operationSuccess = True
        Catch ex As Exception
            operationSuccess = False
        End Try
' Reader and writer are closed here on success, on failure and after early jumps; closing the
' writer completes the WAV file.
closeReader:
        If compatibleWaveProvider IsNot Nothing Then compatibleWaveProvider.Close()
        compatibleWaveProvider = Nothing
        If compatibleWaveFile IsNot Nothing Then compatibleWaveFile.Close()
        compatibleWaveFile = Nothing
        Return operationSuccess
    End Function

End Class
