Imports System.IO
Imports System.Timers
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Runtime.Serialization.Formatters.Binary

Imports NAudio.Wave

Imports MELDAREL.Common


Partial Public Class NEO240EN


#Region "Declarations"

#End Region 'Declarations -------------------------------------------------------------------------------------------------

#Region "UDP File Transfer Command Processing"

    ''' <summary>
    ''' Handles one UDP file-transfer packet from the device and drives the transfer state held in
    ''' th, acting as receiver (FILE_PACKET), as sender (TRANSFER_ACCEPTED, ACK) or for either role
    ''' (ABORT, TRANSFER_DENIED). The header holds a big-endian length in bytes 0-1 and a big-endian
    ''' opcode in bytes 2-3. Which event, flag or follow-up request ends a transfer depends on
    ''' th.internalOpCode.
    ''' </summary>
    Private Sub procesa_UDP_File_Command(ByRef command As Byte())
        ' With Resume Next a failing statement is skipped and execution goes on, so the unlock at
        ' the end of the method is reached even after an exception inside a branch.
        On Error Resume Next
        ' The Static flag lives on this instance across calls. A packet that arrives while another
        ' one is being handled is dropped, not queued.
        Static locked As Boolean = False

        If locked = True Then
            Exit Sub
        End If
        locked = True

        ' The swaps are done in place on the caller's buffer, turning big-endian fields into the
        ' order BitConverter reads on a little-endian host. For example, bytes 01 10 become length
        ' 0x0110 = 272. Handling the same buffer twice would swap the fields back.
        Array.Reverse(command, 0, 2)
        Array.Reverse(command, 2, 2)
        Dim ln As UInt16 = BitConverter.ToUInt16(command, 0)
        Dim opcode As UInt16 = BitConverter.ToUInt16(command, 2)

        Dim needsReset As Boolean = False


        Select Case opcode

            Case NEO240EN.UDP_FILE_OP_CODES.FILE_PACKET
                If th.recieving Then
                    'actualiza la ultima vez que se recibio un paquete (para hacer time_out luego)
                    Array.Reverse(command, 8, 2)
                    Array.Reverse(command, 10, 2)
                    ' Both values are read after their own in-place swaps at offsets 8 and 10. A
                    ' packet with frame count 0 is treated as an empty file: it completes the
                    ' transfer without writing data.
                    Dim cFrame As UInt16 = BitConverter.ToUInt16(command, 8)    'numero de Frame del paquete que leemos del NEO
                    Dim nFrames As UInt16 = BitConverter.ToUInt16(command, 10)  'numero total de frames que comprenden el archivo

                    ' The length field covers everything from offset 8, so dropping the 4 bytes of
                    ' frame number and frame count leaves the file data that starts at offset 12.
                    ' For example, 516 becomes 512 data bytes, which need a buffer of at least 524
                    ' bytes. If the length is below 4, the UInt16 subtraction overflows and Resume
                    ' Next leaves ln unchanged.
                    ln -= 4

                    ' Each accepted packet of an active receive puts th.timeout back at
                    ' UDP_FILE_TIMEOUT.
                    th.timeout = UDP_FILE_TIMEOUT

                    ' The first packet of a receive fixes the frame count for the whole transfer.
                    ' Any later packet that claims a different count takes the abort branch below.
                    If th.nFrames = 0 Then
                        th.nFrames = nFrames
                    End If

                    ' A missing stream means either that none was opened or that an earlier write
                    ' failed and dropped it. For READ_ZM_EXTRA_INFO no event is raised; after the
                    ' local abort, the extra-info request is started again.
                    If ((nFrames <> th.nFrames) Or (th.fs Is Nothing)) Then
                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then
                            RaiseEvent udp_file_transfer_error()
                        End If
                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then
                            RaiseEvent evAudioFileTxError(th.filename)
                        End If
                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.READ_ZM_EXTRA_INFO Then
                            foUdpFileAbortTransfers_Local()
                            foSetZmExtraInfoInitRequest()
                        Else
                            foUdpFileAbortTransfers_Local()
                        End If
                    ElseIf cFrame = th.lastReceived + 1 And nFrames <> 0 And CInt(ln) + 12 > command.Length Then
                        foUdpFileSendNack(th.lastReceived + 1)
                    ElseIf cFrame = th.lastReceived + 1 Then
                        If nFrames = 0 Then
                            udp_file_transfer_progress_complete:
                            th.progress = 100           'en Windows 7 a veces llegan a 17 y el transmisor se duerme
                            foUdpFileSendAck(cFrame)
                            th.lastReceived = cFrame
                        Else
                            ' Progress is the share of frames received so far, rounded by CByte.
                            ' Frame 3 of 12 gives 25.
                            th.progress = CByte(100.0 * (CDbl(cFrame) / CDbl(nFrames)))
                            ' The ack goes out before the write. A failed write is not nacked: the
                            ' frame still counts as received and the missing stream decides the
                            ' outcome later.
                            foUdpFileSendAck(cFrame)
                            Err.Clear()
                            th.fs.Write(command, 12, ln)
                            ' A frame that cannot be written drops the stream, so the transfer ends in an error.
                            If Err.Number <> 0 Then th.fs.Close() : th.fs = Nothing
                            ' lastReceived advances even when the write failed. The next packet
                            ' then meets a missing stream in the check above and aborts, unless
                            ' this was the last frame.
                            th.lastReceived = cFrame
                        End If

                        ' The transfer ends on the frame whose number equals the frame count, or
                        ' at once for an empty file.
                        If cFrame = nFrames Or nFrames = 0 Then
                            ' The timer is stopped and released before any file work, so it plays
                            ' no further part in this transfer.
                            th.timer.Stop()
                            th.timer = Nothing
                            th.recieving = False

                            ' Closing the temp file, copying it and deleting it all happen under
                            ' th.fileMutex. Other code that takes the same mutex never sees these
                            ' steps halfway done.
                            th.fileMutex.WaitOne()
                            ' The file counts as received only when every frame was written and
                            ' the close and the copy below succeed.
                            Dim received As Boolean = th.fs IsNot Nothing
                            ' Clearing the error here means Err.Number, checked after the copy,
                            ' reflects only the close and the copy.
                            Err.Clear()
                            If th.fs IsNot Nothing Then
                                th.fs.Close()
                            End If

                            'movemos el archivo aqui para evitar que algun thread lo abra mientras se escribe
                            If received Then File.Copy(Path.Combine(th.filepath, UDP_FILE_LOCAL_TEMP_FILENAME), Path.Combine(th.filepath, th.localfilename), True)
                            ' A failed close or copy turns a complete receive into a failure. The
                            ' copy overwrites any existing file of the target name.
                            received = received And Err.Number = 0
                            ' The temp file is removed whether or not the copy succeeded. The
                            ' Nothing check keeps Path.Combine from being called without a folder.
                            If th.filepath IsNot Nothing Then
                                TryDeleteFile(Path.Combine(th.filepath, UDP_FILE_LOCAL_TEMP_FILENAME))
                            End If
                            ' The mutex is released before any event is raised, so handlers are
                            ' free to take it themselves.
                            th.fileMutex.ReleaseMutex()

                            th.filepath = Nothing
                            ' On success, received_Log is always raised, followed by the event or
                            ' processing that fits internalOpCode. On failure, READ_ZM_EXTRA_INFO
                            ' raises nothing here.
                            If received Then
                                RaiseEvent received_Log()

                                If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then
                                    RaiseEvent udp_file_transfer_ok()
                                End If
                                If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then
                                    RaiseEvent evAudioFileTxSuccess(th.filename)
                                End If
                                If th.internalOpCode = FILE_INTERNAL_OP_CODE.READ_ZM_EXTRA_INFO Then
                                    ' For an extra-info read, the received file goes on to
                                    ' procesa_ZM_Extra_Info instead of an event being raised.
                                    procesa_ZM_Extra_Info()
                                End If
                            Else
                                If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then RaiseEvent udp_file_transfer_error()
                                If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then RaiseEvent evAudioFileTxError(th.filename)
                            End If
                            ' th.filename is cleared only after the events, because the handlers
                            ' received it as their argument.
                            th.filename = Nothing
                        End If
                    ElseIf cFrame <= th.lastReceived Then
                        ' A repeated or older frame is acked again but not written, so a sender
                        ' whose ack was lost can move on.
                        foUdpFileSendAck(cFrame)
                    Else
                        'Perdimos un paquete (cFrame > lastReceived + 1)
                        'mandamos un nack
                        foUdpFileSendNack(th.lastReceived + 1)
                    End If
                End If
            ' An abort from the device stops whichever direction is active. The events are raised
            ' before the local state is torn down.
            Case NEO240EN.UDP_FILE_OP_CODES.ABORT
                'Detener la transferencia
                If (th.sending Or th.recieving) Then
                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then
                        RaiseEvent udp_file_transfer_aborted()
                    End If
                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then
                        RaiseEvent evAudioFileTxError(th.filename)
                    End If
                    foUdpFileAbortTransfers_Local()

                    ' For an extra-info read, an abort is taken to mean the file is missing on the
                    ' device, and the init request is sent again.
                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.READ_ZM_EXTRA_INFO Then 'aqui estamos pensando que "no existe el archivo"
                        foSetZmExtraInfoInitRequest()
                    End If
                Else
                    ' Even with no transfer running, the local abort still runs.
                    foUdpFileAbortTransfers_Local()
                    'lo quedamos haciendo aqui porque este bug ya salio en produccion y aunque hay dos problemas,
                    'hay un firmware en campo que maneja este comando y no el otro.
                End If
            ' Only the first acceptance of a pending send starts it. Repeated acceptances find
            ' transferAccepted already set and are ignored.
            Case NEO240EN.UDP_FILE_OP_CODES.TRANSFER_ACCEPTED
                'Arrancar el envío de archivo si llegamos a esta parte en estado de sending
                If (th.sending And th.transferAccepted = False) Then
                    th.transferAccepted = True
                    ' Only the first frame goes out here. Each further frame is built only after
                    ' the ACK for the current one (see the ACK branch).
                    udpFileBuildNextFrame()
                End If

            Case NEO240EN.UDP_FILE_OP_CODES.TRANSFER_DENIED
                ' If the packet has no byte 8, the reason stays at -1 and the cause stays
                ' UNESPECIFIED_ERROR. Otherwise byte 8 is taken as a signed device error code, and
                ' both not-ready and busy map to SYS_BUSY.
                Dim reason As SByte = -1
                Dim reasonCause As UDP_TRANSFER_DENIED_REASONS = UDP_TRANSFER_DENIED_REASONS.UNESPECIFIED_ERROR
                If command.Length > 8 Then
                    reason = myCSByte(command(8))
                    Select Case reason
                        Case NEO_INTERNAL_ERROR_CODES.bERROR_NOTREADY
                            reasonCause = UDP_TRANSFER_DENIED_REASONS.SYS_BUSY
                        Case NEO_INTERNAL_ERROR_CODES.bERROR_READ
                            reasonCause = UDP_TRANSFER_DENIED_REASONS.READ_ERROR
                        Case NEO_INTERNAL_ERROR_CODES.bERROR_NOEXIST
                            reasonCause = UDP_TRANSFER_DENIED_REASONS.FILE_DOESNT_EXIST
                        Case NEO_INTERNAL_ERROR_CODES.bERROR_BUSY
                            reasonCause = UDP_TRANSFER_DENIED_REASONS.SYS_BUSY
                        Case Else
                            reasonCause = UDP_TRANSFER_DENIED_REASONS.UNESPECIFIED_ERROR
                    End Select
                End If

                ' A denial of a pending send is acted on only once th.retries exceeds 3. It then
                ' reports, aborts and increments the counter; with 3 or fewer retries this branch
                ' does nothing.
                If th.sending And (th.transferAccepted = False) Then
                    If th.retries > 3 Then
                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then
                            RaiseEvent udp_file_transfer_denied(reasonCause)
                        End If
                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then
                            RaiseEvent evAudioFileTxError(th.filename)
                        End If
                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.READ_ZM_EXTRA_INFO Then
                            foUdpFileAbortTransfers_Local()
                            foSetZmExtraInfoInitRequest()
                        Else
                            foUdpFileAbortTransfers_Local()
                        End If
                        th.retries += 1
                    End If
                ElseIf th.recieving Then
                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then
                        RaiseEvent udp_file_transfer_denied(reasonCause)
                    End If
                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then
                        RaiseEvent evAudioFileTxError(th.filename)
                    End If
                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.READ_ZM_EXTRA_INFO Then
                        foUdpFileAbortTransfers_Local()
                        If reasonCause = UDP_TRANSFER_DENIED_REASONS.FILE_DOESNT_EXIST Then
                            'asumimos que no existe el archivo, y entonces ponemos tadas las lineas con MN y ya
                            foSetZoneManagerFactoryExtraInfo()
                        Else
                            foSetZmExtraInfoInitRequest()
                        End If
                    Else
                        foUdpFileAbortTransfers_Local()
                    End If
                End If
            ' The sender moves forward only on an ACK for the frame it is waiting on, and only
            ' after the device has accepted the transfer.
            Case NEO240EN.UDP_FILE_OP_CODES.ACK
                'provides functionality to detect acks
                If (th.sending And th.transferAccepted) Then
                    Dim ackd As UInt16
                    ' The acked frame number is big-endian at offset 8, like the frame fields of a
                    ' data packet.
                    Array.Reverse(command, 8, 2)
                    ackd = BitConverter.ToUInt16(command, 8)
                    ' An ACK for any other frame is ignored: it neither resends nor advances.
                    If (ackd = th.currSending) Then
                        th.timeout = UDP_FILE_TIMEOUT
                        ' The ACK of the last frame runs the follow-up for what was sent
                        ' (firmware, audio or ACSI update), then the completion signal, and then
                        ' it clears the transfer.
                        If ackd = th.nFrames Then
                            If th.firmwareUpdating Then
                                ' In compatibility mode, only a software reset follows the upload.
                                ' Otherwise an ETX target gets a firmware-update command, and any
                                ' other target gets a reset.
                                If th.fwUpdateCompatibilityMode Then
                                    foSetSoftwareReset()
                                Else
                                    If th.targetDevice = SD_CARDS.ETX Then
                                        'v3.0.0 bootloader requires reset to finish!!
                                        foSetNEOFirmwareUpdate(th.filename, False, False)
                                        ' Bootloader v3.0.0 needs the device to be unplugged to
                                        ' finish. If the version text is shorter than 6
                                        ' characters, Substring throws, Resume Next skips the
                                        ' test, and needsReset stays False.
                                        If neo.deviceInfo.bootloader_ver.Trim.ToLower.Substring(0, 6).Equals("v3.0.0") Then
                                            needsReset = True
                                        End If
                                    Else
                                        foSetSoftwareReset()
                                    End If
                                End If

                            ElseIf th.isAudioFile Then
                                ' On ETX firmware below 117, an uploaded audio file is registered
                                ' with an extra command. Newer firmware gets no follow-up here.
                                If neo.deviceInfo.etxFwVer < 117 Then
                                    foAddAudioRecordFile(th.filename, th.audioFileName, th.audioFileDesc)

                                End If
                            ElseIf th.acsiUpdateAddrs IsNot Nothing And th.acsiUpdateFileName <> String.Empty Then
                                ' An ACSI update is started only when both the address list and
                                ' the file name are present.
                                foSetAcsiFirmwareUpdate(th.acsiUpdateAddrs, th.acsiUpdateFileName, False)
                            End If

                            ' With internalOpCode NONE, the unplug notice replaces the OK event
                            ' when needed. During a firmware update on ETX firmware 124 or later,
                            ' no OK event is raised at all.
                            If th.internalOpCode = FILE_INTERNAL_OP_CODE.NONE Then
                                If needsReset Then
                                    RaiseEvent unplug_to_finish_fw_update()
                                Else
                                    If (th.firmwareUpdating = False) Or (neo.deviceInfo.etxFwVer < 124) Then
                                        RaiseEvent udp_file_transfer_ok()

                                    End If


                                End If
                            Else
                                ' Internal transfers report through flags or their own event
                                ' instead of udp_file_transfer_ok. DONT_GENERATE_EVENTS
                                ' deliberately has no effect.
                                If th.internalOpCode = FILE_INTERNAL_OP_CODE.FLEXNET_IMPORT Then
                                    FlexImportResultOK = True
                                Else
                                    If th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then
                                        ZMExtraInfoControl.sentOK = True
                                    Else
                                        If th.internalOpCode = FILE_INTERNAL_OP_CODE.AUDIO_RECORD_TX Then
                                            RaiseEvent evAudioFileTxSuccess(th.filename)
                                        Else
                                            If th.internalOpCode = FILE_INTERNAL_OP_CODE.DONT_GENERATE_EVENTS Then
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' After a successful last ACK the same local abort ends the transfer,
                            ' which clears the sending state for the next one.
                            foUdpFileAbortTransfers_Local()
                        Else
                            If th.sending Then
                                ' Progress counts frames already sent, including the one just
                                ' built. With 5 of 20, progress is 25. The check for a count above
                                ' zero keeps the division from dividing by zero.
                                th.currSending += 1
                                udpFileBuildNextFrame()
                                If th.nFrames > 0 Then
                                    th.progress = CByte(100.0 * (CDbl(th.currSending) / CDbl(th.nFrames)))
                                End If
                            End If
                        End If
                    End If
                End If
        End Select

        ' Every branch falls through to here, so a later packet is not locked out.
        locked = False
    End Sub

    ''' <summary>
    ''' Reads the line-supervision reply into neo.lineSupervisor and neo.ioPins: the data version,
    ''' tone volume, tone frequency, test period and per-line enable bits. On ETX firmware 117 or
    ''' later, when the packet is long enough, it also reads the supervision A/B bits, the test-tone
    ''' bits, the per-line status nibbles and a threshold. Multi-byte fields are big-endian and are
    ''' swapped in place in the caller's buffer.
    ''' </summary>
    Private Sub procesa_Line_Supervision_Info_Response(ByRef command As Byte())
        Dim indexFill As UInt16
        Dim lineMask As Byte
        Dim counter As UInt16
        Dim actMask As Byte

        Dim current As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.LINE_SUPERVISION) = command(current)
        current += 1
        ' The volume byte is read as signed, so negative dB values come through.
        neo.lineSupervisor.toneVolume_dB = myCSByte(command(current))
        current += 1
        Array.Reverse(command, current, 4)
        ' The frequency is a 4-byte big-endian float, swapped in place before it is read.
        neo.lineSupervisor.toneFreq_Hz = BitConverter.ToSingle(command, current)
        current += 4

        ' These two bytes are skipped without being read.
        current += 2
        Array.Reverse(command, current, 2)
        neo.lineSupervisor.testPeriod_seg = BitConverter.ToUInt16(command, current)
        current += 2

        Array.Reverse(command, current, 2)
        Dim nLines As UInt16 = BitConverter.ToUInt16(command, current)

        current += 2

        lineMask = 1
        actMask = 2

        ' Only 8 line slots are filled, so a larger count is cut to 8 and any further bits are not
        ' read.
        If nLines > 8 Then
            nLines = 8
        End If

        For counter = 0 To nLines - 1
            neo.lineSupervisor.eol(counter).enableA = ((lineMask And command(current)) <> 0)
            neo.lineSupervisor.eol(counter).enableB = ((actMask And command(current)) <> 0)

            lineMask <<= 2
            actMask <<= 2

            If (lineMask = 0) Or (actMask = 0) Then
                lineMask = 1
                actMask = 2
                current += 1
            End If
        Next

        ' Lines beyond the reported count are shown as disabled rather than keeping values from an
        ' earlier reply.
        If nLines < 8 Then


            For counter = nLines To 7
                neo.lineSupervisor.eol(counter).enableA = False

                neo.lineSupervisor.eol(counter).enableB = False

            Next

        End If
        'True Supervision info in A and B Line
        Dim supvMask As UInt16
        If (neo.deviceInfo.etxFwVer >= 117) And (current + 3 <= command.Length) Then
            Array.Reverse(command, current, 2)
            supvMask = BitConverter.ToUInt16(command, current)
            current += 2

            For counter = 0 To 7
                indexFill = 1 << (2 * counter)
                If (supvMask And indexFill) <> 0 Then
                    neo.ioPins.eol(counter).A = True
                Else
                    neo.ioPins.eol(counter).A = False
                End If

                indexFill = 2 << (2 * counter)
                If (supvMask And indexFill) <> 0 Then
                    neo.ioPins.eol(counter).B = True
                Else
                    neo.ioPins.eol(counter).B = False
                End If
            Next
            ' The next byte holds one test-tone bit per line, with line n at bit n.
            supvMask = command(current)
            current += 1
            For counter = 0 To 7
                indexFill = 1 << counter
                If (supvMask And indexFill) = 0 Then
                    neo.lineSupervisor.eol(counter).testToneActive = False
                Else
                    neo.lineSupervisor.eol(counter).testToneActive = True
                End If
            Next
        Else
            ' On older firmware or with a short packet, the A/B supervision bits are cleared, but
            ' testToneActive is left as it was.
            For counter = 0 To 7
                neo.ioPins.eol(counter).A = False
                neo.ioPins.eol(counter).B = False
            Next
        End If

        ' Each of the 8 status bytes holds statusA in its high nibble and statusB in its low
        ' nibble. For example, &H3A gives statusA 3 and statusB 10.
        If neo.deviceInfo.etxFwVer >= 117 And current + 8 <= command.Length Then
            For counter = 0 To 7
                lineMask = command(current)
                actMask = lineMask And &HF
                lineMask >>= 4
                current += 1
                neo.lineSupervisor.eol(counter).statusA = lineMask
                neo.lineSupervisor.eol(counter).statusB = actMask
            Next
        End If

        ' The threshold is the next byte, read as signed.
        If neo.deviceInfo.etxFwVer >= 117 And (current + 1) <= command.Length Then
            neo.lineSupervisor.fakeActThreshold = myCSByte(command(current))
            current += 1
        End If
    End Sub

    ''' <summary>
    ''' Reads the events status reply: the data version, five counters, and then four lists, each
    ''' preceded by its element count. Every read is checked with packetHasBytes first. A short
    ''' packet ends the parse early, leaving the fields read so far updated and the rest as they
    ''' were.
    ''' </summary>
    Private Sub procesa_Events_Status(ByRef command As Byte())
        Dim current As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        ' The 7 bytes are the version, the five counters and the count of the first list.
        If Not packetHasBytes(command, current, 7) Then
            Exit Sub
        End If
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.EVENTS_STATUS) = command(current)
        current += 1
        neo.events.tCount = command(current)
        current += 1
        neo.events.cCount = command(current)
        current += 1
        neo.events.aCount = command(current)
        current += 1
        neo.events.eCount = command(current)
        current += 1
        neo.events.evacCount = command(current)

        Dim i As Byte
        Dim n As Byte

        current += 1
        n = command(current)
        current += 1
        ' Each active trigger takes 2 bytes. The extra byte is the count of the next list, so the
        ' read of that count is covered too.
        If Not packetHasBytes(command, current, CInt(n) * 2 + 1) Then
            Exit Sub
        End If
        If n <> 0 Then
            ReDim neo.events.tActive(n - 1)
            For i = 0 To n - 1
                ' A trigger id is one ASCII letter followed by its number as two digits. For
                ' example, bytes 54 05 give "T05".
                neo.events.tActive(i) = System.Text.Encoding.ASCII.GetString(command, current, 1)
                current += 1
                neo.events.tActive(i) &= command(current).ToString("00")
                current += 1
            Next
        Else
            ' An empty list is stored as Nothing, not as an empty array.
            neo.events.tActive = Nothing
        End If

        n = command(current)
        current += 1
        ' As above, the +1 covers the count byte of the list that follows.
        If Not packetHasBytes(command, current, CInt(n) + 1) Then
            Exit Sub
        End If
        If n <> 0 Then
            ReDim neo.events.cActive(n - 1)
            For i = 0 To n - 1
                neo.events.cActive(i) = command(current)
                current += 1
            Next
        Else
            neo.events.cActive = Nothing
        End If

        n = command(current)
        current += 1
        If Not packetHasBytes(command, current, CInt(n) + 1) Then
            Exit Sub
        End If
        If n <> 0 Then
            ReDim neo.events.eActive(n - 1)
            For i = 0 To n - 1
                neo.events.eActive(i) = command(current)
                current += 1
            Next
        Else
            neo.events.eActive = Nothing
        End If

        n = command(current)
        current += 1
        ' The last list has no count after it, so only its own n bytes are required.
        If Not packetHasBytes(command, current, CInt(n)) Then
            Exit Sub
        End If
        If n <> 0 Then
            ReDim neo.events.eInExecution(n - 1)
            For i = 0 To n - 1
                neo.events.eInExecution(i) = command(current)
                current += 1
            Next
        Else
            neo.events.eInExecution = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Parses one reply packet of installed triggers into neo.events.tInstalled, one record after
    ''' another until the buffer ends. ReDim Preserve keeps slots filled by earlier packets, and
    ''' each parsed record is stamped with this packet's data version. Afterwards the stored version
    ''' is updated only if every slot carries that version; otherwise foGetInstalledTriggers is
    ''' called again from the first stale slot.
    ''' </summary>
    Private Sub procesa_Installed_Triggers_Response(ByRef command As Byte())
        Dim current As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16
        Dim pos As Integer
        dataVer = command(current)
        current += 1
        neo.events.tCount = command(current)
        current += 1
        If neo.events.tCount > 0 Then
            ReDim Preserve neo.events.tInstalled(neo.events.tCount - 1)
            Dim allTriggersOk As Boolean = True

            ' A record is: a 1-based slot number, a status byte on firmware 107 or later, a
            ' 3-character code, the data, name and description lengths, and then those three
            ' fields.
            Do While current < command.Length()
                pos = command(current)
                ' A slot number out of range stops the parse with no version update and no new
                ' request.
                If pos < 1 Or pos > neo.events.tInstalled.Length Then
                    Exit Sub
                End If
                neo.events.tInstalled(pos - 1).id = pos
                current += 1
                ' 7 bytes are the status byte, the 3-byte code and the three length bytes; older
                ' firmware has no status byte and needs 6.
                If Not packetHasBytes(command, current, If(neo.deviceInfo.etxFwVer >= 107, 7, 6)) Then
                    Exit Sub
                End If
                If neo.deviceInfo.etxFwVer >= 107 Then
                    ' Bit 5 of the status byte marks the trigger as in use. On firmware without
                    ' the byte, in_use is always False.
                    If (command(current) And &H20) > 0 Then   'bit 5 alto indica que evento esta installed
                        neo.events.tInstalled(pos - 1).in_use = True
                    Else
                        neo.events.tInstalled(pos - 1).in_use = False
                    End If
                    current += 1
                Else
                    neo.events.tInstalled(pos - 1).in_use = False
                End If
                neo.events.tInstalled(pos - 1).code = System.Text.Encoding.ASCII.GetString(command, current, 3)
                current += 3

                Dim dataLen As Byte = command(current)
                Dim nameLen As Byte
                Dim descLen As Byte

                current += 1

                nameLen = command(current)
                current += 1
                descLen = command(current)
                current += 1

                ' The texts are cut to 31 and 63 characters, but the record holds their full
                ' lengths, and the next field starts after them.
                Dim nameSize As Byte = nameLen, descSize As Byte = descLen
                If nameLen > EM_MAX_NAME_LENGTH Then
                    nameLen = EM_MAX_NAME_LENGTH
                End If
                If descLen > EM_MAX_DESC_LENGTH Then
                    descLen = EM_MAX_DESC_LENGTH
                End If

                ' The check uses the full wire lengths, not the cut ones, because all of those
                ' bytes are skipped.
                If Not packetHasBytes(command, current, CInt(dataLen) + nameSize + descSize) Then
                    Exit Sub
                End If

                If dataLen > 0 Then
                    ReDim neo.events.tInstalled(pos - 1).data(dataLen - 1)
                    Array.Copy(command, current, neo.events.tInstalled(pos - 1).data, 0, dataLen)
                    current += dataLen
                Else
                    ' A record without data stores Nothing rather than an empty array.
                    neo.events.tInstalled(pos - 1).data = Nothing
                End If

                neo.events.tInstalled(pos - 1).name = System.Text.Encoding.ASCII.GetString(command, current, nameLen)
                current += nameSize

                neo.events.tInstalled(pos - 1).desc = System.Text.Encoding.ASCII.GetString(command, current, descLen)
                current += descSize

                neo.events.tInstalled(pos - 1).dataVer = dataVer
            Loop
            ' If the loop leaves early, pos is the 1-based index of the first slot whose version
            ' differs, and that index is where the new request starts.
            For pos = 1 To neo.events.tInstalled.Length
                If neo.events.tInstalled(pos - 1).dataVer <> dataVer Then
                    allTriggersOk = False
                    Exit For
                End If
            Next
            If allTriggersOk = True Then
                NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_TRIGGERS) = dataVer
            Else
                foGetInstalledTriggers(pos)
            End If
        Else
            ' With no triggers installed, the stored version is copied from the device-side
            ' version and the list is cleared.
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_TRIGGERS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_TRIGGERS)
            neo.events.tInstalled = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Parses one reply packet of installed conditions in the same way as the trigger parser:
    ''' records are read until the end of the buffer, and the version is updated only when every
    ''' slot has this packet's version, otherwise foGetInstalledConditions is called from the first
    ''' stale slot. Names and descriptions are stored at full length here.
    ''' </summary>
    Private Sub procesa_Installed_Conditions_Response(ByRef command As Byte())
        Dim current As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16
        Dim pos As Integer
        dataVer = command(current)
        current += 1
        neo.events.cCount = command(current)
        current += 1
        If neo.events.cCount > 0 Then
            ReDim Preserve neo.events.cInstalled(neo.events.cCount - 1)
            Dim allConditionsOk As Boolean = True
            Do While current < command.Length()
                pos = command(current)
                If pos < 1 Or pos > neo.events.cInstalled.Length Then
                    Exit Sub
                End If
                neo.events.cInstalled(pos - 1).id = pos
                current += 1
                ' The fixed part after the slot number grows with firmware: 3 length bytes, plus a
                ' status byte from firmware 107, plus an enabled byte from firmware 106. Firmware
                ' 106 therefore needs 4 bytes and firmware 107 or later needs 5.
                Dim headerLen As Integer = 3
                If neo.deviceInfo.etxFwVer >= 107 Then
                    headerLen += 1
                End If
                If neo.deviceInfo.etxFwVer >= 106 Then
                    headerLen += 1
                End If
                If Not packetHasBytes(command, current, headerLen) Then
                    Exit Sub
                End If
                If neo.deviceInfo.etxFwVer >= 107 Then
                    If (command(current) And &H20) > 0 Then   'bit 5 alto indica que evento esta installed
                        neo.events.cInstalled(pos - 1).in_use = True
                    Else
                        neo.events.cInstalled(pos - 1).in_use = False
                    End If
                    current += 1
                Else
                    neo.events.cInstalled(pos - 1).in_use = False
                End If
                If neo.deviceInfo.etxFwVer >= 106 Then
                    ' Any nonzero byte means enabled. Firmware before 106 sends no such byte, and
                    ' every condition counts as enabled.
                    neo.events.cInstalled(pos - 1).enabled = If(command(current) <> 0, True, False)
                    current += 1
                Else
                    neo.events.cInstalled(pos - 1).enabled = True
                End If
                Dim exprLen As Byte = command(current)
                Dim nameLen As Byte
                Dim descLen As Byte

                current += 1

                nameLen = command(current)
                current += 1
                descLen = command(current)
                current += 1
                If Not packetHasBytes(command, current, CInt(exprLen) + nameLen + descLen) Then
                    Exit Sub
                End If
                neo.events.cInstalled(pos - 1).expr = System.Text.Encoding.ASCII.GetString(command, current, exprLen)
                current += exprLen

                neo.events.cInstalled(pos - 1).name = System.Text.Encoding.ASCII.GetString(command, current, nameLen)
                current += nameLen

                neo.events.cInstalled(pos - 1).desc = System.Text.Encoding.ASCII.GetString(command, current, descLen)
                current += descLen

                neo.events.cInstalled(pos - 1).dataVer = dataVer
            Loop
            ' As with the triggers, an early exit leaves pos at the first slot that holds another
            ' version.
            For pos = 1 To neo.events.cInstalled.Length
                If neo.events.cInstalled(pos - 1).dataVer <> dataVer Then
                    allConditionsOk = False
                    Exit For
                End If
            Next
            If allConditionsOk = True Then
                NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_CONDITIONS) = dataVer
            Else
                foGetInstalledConditions(pos)
            End If
        Else
            ' No conditions: the list is cleared and the stored version follows the device-side
            ' version.
            neo.events.cInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_CONDITIONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_CONDITIONS)
        End If

    End Sub

    ''' <summary>
    ''' Parses one reply packet of installed actions in the same way as the other two installed-item
    ''' parsers, with the raw action bytes copied per slot. Resume Next means a failing statement is
    ''' skipped and parsing goes on with the next one.
    ''' </summary>
    Private Sub procesa_Installed_Actions_Response(ByRef command As Byte())
        On Error Resume Next
        Dim current As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16
        Dim pos As Integer
        dataVer = command(current)
        current += 1
        neo.events.aCount = command(current)
        current += 1
        If neo.events.aCount > 0 Then
            ReDim Preserve neo.events.aInstalled(neo.events.aCount - 1)
            Dim allActionsOk As Boolean = True
            Do While current < command.Length()
                pos = command(current)
                If pos < 1 Or pos > neo.events.aInstalled.Length Then
                    Exit Sub
                End If
                current += 1
                ' 4 bytes are the status byte and the three length bytes; before firmware 107
                ' there is no status byte.
                If Not packetHasBytes(command, current, If(neo.deviceInfo.etxFwVer >= 107, 4, 3)) Then
                    Exit Sub
                End If
                If neo.deviceInfo.etxFwVer >= 107 Then
                    If (command(current) And &H20) > 0 Then   'bit 5 alto indica que evento esta installed
                        neo.events.aInstalled(pos - 1).in_use = True
                    Else
                        neo.events.aInstalled(pos - 1).in_use = False
                    End If
                    current += 1
                Else
                    neo.events.aInstalled(pos - 1).in_use = False
                End If

                Dim actionLen As Byte = command(current)
                Dim nameLen As Byte
                Dim descLen As Byte

                current += 1

                nameLen = command(current)
                current += 1
                descLen = command(current)
                current += 1
                If Not packetHasBytes(command, current, CInt(actionLen) + nameLen + descLen) Then
                    Exit Sub
                End If
                neo.events.aInstalled(pos - 1).id = pos
                ' An action length of 0 gives an empty array here (upper bound -1), not Nothing,
                ' and the copy then moves nothing.
                ReDim neo.events.aInstalled(pos - 1).action(actionLen - 1)
                Array.Copy(command, current, neo.events.aInstalled(pos - 1).action, 0, actionLen)
                current += actionLen

                neo.events.aInstalled(pos - 1).name = System.Text.Encoding.ASCII.GetString(command, current, nameLen)
                current += nameLen

                neo.events.aInstalled(pos - 1).desc = System.Text.Encoding.ASCII.GetString(command, current, descLen)
                current += descLen

                neo.events.aInstalled(pos - 1).dataVer = dataVer
            Loop
            ' An early exit leaves pos at the first stale slot, and foGetInstalledActions starts
            ' from it.
            For pos = 1 To neo.events.aInstalled.Length
                If neo.events.aInstalled(pos - 1).dataVer <> dataVer Then
                    allActionsOk = False
                    Exit For
                End If
            Next
            If allActionsOk = True Then
                NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_ACTIONS) = dataVer
            Else
                foGetInstalledActions(pos)
            End If
        Else
            neo.events.aInstalled = Nothing
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.INSTALLED_ACTIONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.INSTALLED_ACTIONS)
        End If

    End Sub

    ''' <summary>
    ''' Reads the list of audio record ids. The data version is stored at once, and then nRecords
    ''' NUL-terminated ASCII ids follow. On firmware FW_1_25 or later, the ids "EM" and "AL" (any
    ''' case) are not kept. The array is rebuilt on every call, and every field other than the id is
    ''' reset to its default.
    ''' </summary>
    Private Sub procesa_Audio_Records_List(ByRef command As Byte())
        Dim current As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim dataVer As Int16
        Dim nRecords As Byte
        Dim counter As Byte
        Dim i As Byte
        ' Packets shorter than 10 bytes are ignored entirely and leave the previous list
        ' untouched.
        If command.Length < 10 Then
            Exit Sub
        End If

        dataVer = command(current)
        current += 1
        NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.AUDIO_RECORDS) = dataVer

        nRecords = command(current)
        current += 1
        'En los ultimos firmwares NO contamos el evacuation file record, como archivo de audio
        Dim keptRecords As Byte = nRecords
        ' The array is sized before the zero check, so a count of 0 leaves an empty array rather
        ' than Nothing.
        ReDim neo.audioRecords(nRecords - 1)

        If nRecords = 0 Then
            Exit Sub
        End If

        For i = 0 To nRecords - 1
            neo.audioRecords(i).id = String.Empty
            neo.audioRecords(i).desc = String.Empty
            neo.audioRecords(i).name = String.Empty
            neo.audioRecords(i).dataVer = -1
            neo.audioRecords(i).size = 0
            neo.audioRecords(i).min = 0
            neo.audioRecords(i).sec = 0
            neo.audioRecords(i).isEvacFile = False
            neo.audioRecords(i).isAlertFile = False
        Next

        i = 0
        ' A nonzero Byte counts as True, so the loop runs once per announced record, or until the
        ' buffer ends.
        Do While nRecords
            If current >= command.Length Then
                Exit Do
            End If

            counter = 0
            ' Counts the characters up to the NUL terminator, stopping before the scan runs past
            ' the end of the buffer.
            Do While command(current + counter) <> 0
                If current + counter + 1 >= command.Length Then
                    Exit Do
                End If
                counter += 1
            Loop

            neo.audioRecords(i).id = System.Text.Encoding.ASCII.GetString(command, current, counter)

            If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 Then
                ' A skipped id does not advance i, so the next id overwrites its slot. For
                ' example, ids "A1", "EM", "A2" fill slots 0 and 1 and give keptRecords 2.
                If neo.audioRecords(i).id.ToUpper = "EM" Or neo.audioRecords(i).id.ToUpper = "AL" Then
                    keptRecords -= 1
                Else
                    i += 1
                End If
            Else
                i += 1
            End If
            ' Steps over the id and its terminator.
            current += counter + 1
            nRecords -= 1
        Loop

        ' The array is shrunk to the ids that were kept, so skipped ids leave no empty slots at
        ' the end.
        If Me.neo.audioRecords.Length <> keptRecords Then
            ReDim Preserve Me.neo.audioRecords(keptRecords - 1)
        End If
        'possible size mismatch (evac file doesn't count as alert file)
    End Sub

    ''' <summary>
    ''' Tells whether count bytes starting at offset lie inside the buffer. The sum is done in Long
    ''' so large values cannot overflow Integer. For example, with length 20 and offset 15, a count
    ''' of 5 fits and 6 does not. A missing buffer or a negative offset or count gives False.
    ''' </summary>
    Private Shared Function packetHasBytes(ByVal command As Byte(), ByVal offset As Integer, ByVal count As Integer) As Boolean
        Return command IsNot Nothing AndAlso offset >= 0 AndAlso count >= 0 AndAlso CLng(offset) + count <= command.Length
    End Function

#End Region 'Event Processing ------------------------------------------------------------------------------------------------

End Class
