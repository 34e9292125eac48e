' Converts WAV or MP3 files into 16-bit mono WAV at a chosen rate, manages a queue of audio
' uploads, and sends firmware update commands to the device. foConvertToWav works on a ".tmp" copy
' next to the output. It may add a Media Foundation resampling pass, then writes the final file.
' fWavWriteOurMetadata first trims the WAV with fWavRemoveMetadata, then appends a LIST/INFO chunk
' whose tags fWavMetadataAddTag builds. The abort functions edit the shared audioTx queue under
' audioTx.mutex and move aborted entries into audioTx.done. foAddAudioRecordFile and
' foSetNEOFirmwareUpdate build null-terminated ASCII payloads and queue them as SET commands.
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class NEO240EN

#Region "EMERGENCIES"

#End Region

#Region "FIRMWARE"

#End Region

#Region "sAUDIO_RECORD_TX"

    ''' <summary>
    ''' Upload state shared by the abort functions: queue, done, totalBytes and the mutex.
    ''' foAbortAudioFileTx changes the queue only while it holds the mutex.
    ''' </summary>
    Dim audioTx As sAUDIO_RECORD_TX_CONTROL

    Private Function foConvertToWav(ByVal inputFile As String, Optional ByVal outputFile As String = "", Optional ByVal sampleRate As AUDIO_SAMPLE_RATES = AUDIO_SAMPLE_RATES._24KHz) As Boolean

        Dim extension As String = System.IO.Path.GetExtension(inputFile).ToLower
        Dim tempFilePath As String = String.Empty

        ' Create a new Wave file with the desired sample rate, bitrate (24KHz,16bit and Mono Channel)
        ' in reality, the function doesn't use the .NET Framework. Uses Win API(Windows Media Foundation, for Microsoft Windows Server 2008, Windows Vista, Windows 7, 
        ' Windows Server 2008 R2, Windows Home Server and Windows 8 , 8.1). FFMPEG Would be a alternative to this.
        Dim WinAPI_OSDetect As Boolean = False
        Dim os As String
        Dim wfr As NAudio.Wave.WaveFileReader = Nothing
        Dim reader As NAudio.Wave.Mp3FileReader = Nothing
        Dim resampler As NAudio.Wave.MediaFoundationResampler = Nothing
        Dim targetFormat As NAudio.Wave.WaveFormat = Nothing
        Dim conversionStream As NAudio.Wave.WaveFormatConversionStream = Nothing
        Dim bSuccess As Boolean = False

        ' Only Win32NT with major version 6 sets WinAPI_OSDetect, and that flag alone enables the
        ' Media Foundation pass. Every other platform goes straight to WaveFormatConversionStream.
        ' The os text is set but does not change the flow.
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                os = "Win 3.1"
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        os = "Win95"
                    Case 10
                        os = "Win98"
                    Case 90
                        os = "WinME"
                    Case Else
                        os = "Unknown"
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        os = "NT 3.51"
                    Case 4
                        os = "NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                os = "Win2000"
                            Case 1
                                os = "WinXP"
                            Case 2
                                os = "Win2003"
                        End Select
                    Case 6
                        WinAPI_OSDetect = True
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                os = "Vista/Win2008Server"
                            Case 1
                                os = "Win7/Win2008Server R2"
                            Case 2
                                os = "Win8/Win2012Server"
                            Case 3
                                os = "Win8.1/Win2012Server R2"
                            Case Else
                                os = "Unknown"
                        End Select
                    Case Else
                        os = "Unknown"
                End Select
            Case PlatformID.WinCE
                os = "Win CE"
            Case Else
                os = "Unknown"
        End Select

        Try

            If Not IO.File.Exists(inputFile) Then Return False

            ' The extension was lowercased, so ".MP3" is accepted too. Any extension other than
            ' .wav or .mp3 returns False before any file is touched.
            If Not extension = ".wav" And Not extension = ".mp3" Then Return False

            ' Default output names: "song.mp3" becomes "song.wav", and "a.wav" becomes
            ' "a_new.wav", because "_new" is inserted before the last four characters.
            If outputFile = "" Then
                If extension = ".mp3" Then
                    outputFile = inputFile.Substring(0, inputFile.Length - 3) + "wav"
                Else
                    outputFile = inputFile.Insert(inputFile.Length - 4, "_new")
                End If
            End If

            ' Both branches leave inputFile naming a PCM ".tmp" file beside the output, for
            ' example "a_new.tmp", so the caller's original file is never modified.
            If System.IO.Path.GetExtension(inputFile).ToLower = ".mp3" Then


                reader = New NAudio.Wave.Mp3FileReader(inputFile) 'file is converted to Mp3FileReader because inpout file is mp3

                tempFilePath = outputFile.Substring(0, outputFile.Length - 3) + "tmp"
                NAudio.Wave.WaveFileWriter.CreateWaveFile(tempFilePath, reader) 'Create a temp file for transformation

                inputFile = tempFilePath

                reader.Close()
                reader = Nothing

            Else

                tempFilePath = outputFile.Substring(0, outputFile.Length - 3) + "tmp"

                ' File.Copy does not overwrite, so a leftover ".tmp" from an earlier run throws
                ' here and the catch returns False.
                System.IO.File.Copy(inputFile, tempFilePath)

                inputFile = tempFilePath

            End If

            wfr = New NAudio.Wave.WaveFileReader(inputFile)

            If wfr.WaveFormat.BitsPerSample <> 16 Then

                ' "a_new.tmp" becomes "a_new_.tmp" in the same folder; tempFilePath now names the
                ' file deleted at the end.
                tempFilePath = System.IO.Path.GetFileNameWithoutExtension(inputFile) & "_" & System.IO.Path.GetExtension(inputFile)
                tempFilePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(inputFile), tempFilePath)

                wfr.Close()
                wfr = Nothing

                ' The reader is closed first so the copy is not held open. On success that copy is
                ' deleted and the 16-bit file becomes the working input.
                If fConvertWavSamplesTo16bits(inputFile, tempFilePath) Then

                    TryDeleteFile(inputFile)
                    inputFile = tempFilePath

                Else
                    ' The copy stays the input, so it is the temporary file deleted at the end.
                    tempFilePath = inputFile
                End If

                wfr = New NAudio.Wave.WaveFileReader(inputFile)

            End If

            ' The resampled data is written to outputFile. The working input is then deleted and
            ' outputFile is renamed to the input's name in the same folder. This frees outputFile
            ' for the final write and leaves inputFile naming the resampled data.
            If WinAPI_OSDetect Then
                resampler = New NAudio.Wave.MediaFoundationResampler(wfr, CInt(sampleRate))

                If IO.File.Exists(outputFile) Then
                    IO.File.Delete(outputFile)
                End If

                NAudio.Wave.WaveFileWriter.CreateWaveFile(outputFile, resampler)

                wfr.Close()
                wfr = Nothing

                resampler.Dispose()
                resampler = Nothing

                If IO.File.Exists(inputFile) Then
                    IO.File.Delete(inputFile)
                End If

                My.Computer.FileSystem.RenameFile(outputFile, System.IO.Path.GetFileName(inputFile))

                If IO.File.Exists(outputFile) Then
                    IO.File.Delete(outputFile)
                End If
                wfr = New NAudio.Wave.WaveFileReader(inputFile)

            End If


            ' The last pass always targets 16 bits and one channel at sampleRate, whether or not
            ' the Media Foundation pass ran.
            targetFormat = New NAudio.Wave.WaveFormat(CInt(sampleRate), 16, 1)
            conversionStream = New NAudio.Wave.WaveFormatConversionStream(targetFormat, wfr)
            If IO.File.Exists(outputFile) Then
                IO.File.Delete(outputFile)
            End If
            NAudio.Wave.WaveFileWriter.CreateWaveFile(outputFile, conversionStream)

            conversionStream.Close()
            conversionStream = Nothing
            wfr.Close()
            wfr = Nothing

            bSuccess = True

        Catch ex As Exception
            bSuccess = False
        End Try

        'ensure all file streams are disposed of correctly
        If IsNothing(wfr) = False Then
            wfr.Close()
        End If

        If IsNothing(reader) = False Then
            reader.Close()
        End If

        If IsNothing(resampler) = False Then
            resampler.Dispose()
        End If

        If IsNothing(conversionStream) = False Then
            conversionStream.Close()
        End If

        ' Streams still open after an exception are closed above, so the temporary file is no
        ' longer locked and can be deleted below.
        targetFormat = Nothing
        wfr = Nothing
        reader = Nothing
        resampler = Nothing
        conversionStream = Nothing

        ' Delete the temporary file
        If System.IO.File.Exists(tempFilePath) Then
            ' On every successful path, tempFilePath names the current working input at this
            ' point, so only outputFile remains afterwards.
            IO.File.Delete(tempFilePath)
        End If

        Return bSuccess

    End Function
    ''' <summary>
    ''' Cuts a WAV down to everything before its sample data plus the sample data itself, dropping
    ''' any chunks after it. Returns False and leaves the file unchanged when no "data" tag is found
    ''' near the start.
    ''' </summary>
    Private Function fWavRemoveMetadata(ByVal filePath As String) As Boolean

        Dim bSuccess As Boolean
        Dim wfr As NAudio.Wave.WaveFileReader = Nothing
        Dim dataLength As ULong
        Dim dataStart As ULong
        Dim buffer() As Byte = Nothing

        bSuccess = False

        Try

            'Test if is a wav file
            If System.IO.Path.GetExtension(filePath).ToLower <> ".wav" Then Return False
            If Not IO.File.Exists(filePath) Then Return False

            'Read the WAV file into memory
            wfr = New NAudio.Wave.WaveFileReader(filePath)
            buffer = IO.File.ReadAllBytes(filePath)

            ' dataLength is SampleCount times BlockAlign. That is the number of sample bytes kept
            ' after dataStart.
            dataLength = wfr.SampleCount * wfr.BlockAlign
            dataStart = 44

            'Search the WAV file for a data chunk
            bSuccess = False
            ' Only offsets 36 to 50 are searched, which covers fmt chunks of 16 to 30 bytes.
            ' dataStart skips "data" and its 4-byte size: a match at 36 gives 44, a match at 38
            ' gives 46.
            For index As Integer = 36 To 50 Step 1
                If buffer(index) = CByte(Asc("d")) And
                   buffer(index + 1) = CByte(Asc("a")) And
                   buffer(index + 2) = CByte(Asc("t")) And
                   buffer(index + 3) = CByte(Asc("a")) Then
                    bSuccess = True
                    dataStart = index + 8
                    Exit For
                End If
            Next

            If IsNothing(wfr) = False Then wfr.Close()
            wfr = Nothing

            If bSuccess Then

                'Trime the WAV file
                ReDim Preserve buffer(CInt(dataStart + dataLength - 1))

                ' The RIFF size at offset 4 is the file length minus the 8 bytes of "RIFF" and the
                ' size field. For example, 44 + 1000 bytes gives a 1044-byte file and a size of
                ' 1036.
                Dim riffSize As UInt32 = buffer.Length() - 8
                Array.Copy(BitConverter.GetBytes(riffSize), 0, buffer, 4, 4)

                If IO.File.Exists(filePath) Then
                    IO.File.Delete(filePath)
                End If
                IO.File.WriteAllBytes(filePath, buffer)

            End If

            buffer = Nothing
            Return bSuccess

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Rewrites a WAV as its bare header and samples followed by one LIST/INFO chunk. The chunk
    ''' holds ICOP with csum as eight uppercase hex digits, then ICMT with desc, then INAM with
    ''' name. Returns False when the file is not a .wav, is missing, cannot be trimmed, or any step
    ''' throws.
    ''' </summary>
    Private Function fWavWriteOurMetadata(ByVal filePath As String, ByVal name As String, ByVal desc As String, ByVal csum As UInt32) As Boolean

        Dim extension As String
        Dim buffer() As Byte
        Dim chunkSize As UInt32
        Dim buffer_punt As UInt32

        Try

            'Test if is a wav file
            extension = System.IO.Path.GetExtension(filePath).ToLower
            If extension <> ".wav" Then Return False
            If Not IO.File.Exists(filePath) Then Return False

            ' Remove any existing metadata
            If Not fWavRemoveMetadata(filePath) Then Return False

            ' Create a chunk to store the limited size metadata in
            ReDim buffer(11)
            ' buffer starts as the 12-byte list header: "LIST" at 0, the size at 4 and "INFO" at
            ' 8. Each tag call then appends its record at the end.
            buffer_punt = 0

            ' Write the LIST portion of the chunk custom header
            Array.Copy(String2AsciiByteArray("LIST", 0), 0, buffer, 0, 4)
            Array.Copy(String2AsciiByteArray("INFO", 0), 0, buffer, 8, 4)

            fWavMetadataAddTag(buffer, "ICOP", csum.ToString("X8")) ' custom tag to save wav samples checksum
            fWavMetadataAddTag(buffer, "ICMT", desc) ' wav metadata tag for description
            fWavMetadataAddTag(buffer, "INAM", name) ' wav metadata tag for name

            ' The LIST size counts "INFO" and the tag records, but not "LIST" or the size field
            ' itself.
            chunkSize = buffer.Length() - 8
            Array.Copy(BitConverter.GetBytes(chunkSize), 0, buffer, 4, 4)

            'As MELDAREL Devices, we need IEEE-PCM WAV Files
            Dim byteswavefile() As Byte = System.IO.File.ReadAllBytes(filePath)

            ' The trimmed file's length is where the LIST chunk will start.
            buffer_punt = byteswavefile.Length()

            ' Write the LIST portion of the chunk custom header
            ReDim Preserve byteswavefile(byteswavefile.Length() + (buffer.Length - 1))
            ' The file grows by exactly buffer.Length bytes, and the chunk is copied into the new
            ' tail.
            Array.Copy(buffer, 0, byteswavefile, buffer_punt, buffer.Length)

            ' Appending the chunk changes the RIFF size, so offset 4 is rewritten with the new
            ' length minus 8.
            chunkSize = byteswavefile.Length() - 8
            Array.Copy(BitConverter.GetBytes(chunkSize), 0, byteswavefile, 4, 4)

            'Save the wave file again
            System.IO.File.WriteAllBytes(filePath, byteswavefile)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Appends one INFO record to metadata: a 4-byte id, a 4-byte little-endian size, then the
    ''' text. Returns False without change if tag is Nothing or is not exactly four characters.
    ''' </summary>
    Private Function fWavMetadataAddTag(ByRef metadata As Byte(), ByVal tag As String, Optional ByVal data As String = Nothing) As Boolean

        ' A Nothing array becomes one zero byte, so the first record then starts at offset 1.
        If IsNothing(metadata) Then ReDim metadata(0)

        If IsNothing(tag) Then Return False
        If tag.Length <> 4 Then Return False

        Dim tmpdata_len As UInt32 = 0
        Dim tmpdata As Byte() = String2AsciiByteArray(tag, 0)
        ReDim Preserve tmpdata(tmpdata.Length - 2)

        If IsNothing(data) Then data = String.Empty
        ' The size field counts the text plus one terminating byte. Empty or Nothing data gives a
        ' size of 1 and a single zero byte.
        tmpdata_len = CUInt(data.Length + 1)

        ' tmpdata becomes the 8-byte record header plus tmpdata_len bytes; the size is written
        ' into bytes 4 to 7 next.
        ReDim Preserve tmpdata(8 + tmpdata_len - 1)

        Array.Copy(BitConverter.GetBytes(tmpdata_len), 0, tmpdata, 4, 4)

        If data.Length > 0 Then
            Array.Copy(String2AsciiByteArray(data, 0), 0, tmpdata, 8, tmpdata_len)
        Else
            tmpdata(8) = 0
        End If

        ' Odd-length records get one zero pad byte so the next record starts at an even offset,
        ' while the size field keeps the unpadded count. For example, ICOP holds 8 hex digits: its
        ' size is 9, the record is 17 bytes, and it is padded to 18.
        If (tmpdata.Length And 1) <> 0 Then
            ReDim Preserve tmpdata(tmpdata.Length)
            tmpdata(tmpdata.Length - 1) = 0
        End If

        ReDim Preserve metadata(metadata.Length + tmpdata.Length - 1)

        Array.Copy(tmpdata, 0, metadata, (metadata.Length - tmpdata.Length), tmpdata.Length)

        Return True

    End Function
    ''' <summary>
    ''' Adds every byte of the data chunk into a 32-bit sum. Returns 0 when the file is not a .wav,
    ''' is missing, is not PCM, is under 512 bytes, has no "data" tag in its first 512 bytes, or its
    ''' data would run past the end. A 0 result therefore also covers those failures.
    ''' </summary>
    Private Function fWavGetSamplesChecksum(ByVal filePath As String) As UInt32

        Dim csum As ULong
        Dim wfr As NAudio.Wave.WaveFileReader = Nothing
        Dim fs As IO.FileStream
        Dim dataStartBytes() As Byte
        Dim datalen As ULong
        Dim datastart As ULong
        Dim bFound As Boolean
        Dim idx As ULong

        csum = 0
        datastart = 44
        ReDim dataStartBytes(511)
        fs = Nothing
        bFound = False

        Try

            'Test if is a wav file
            If System.IO.Path.GetExtension(filePath).ToLower <> ".wav" Then Return 0
            If Not IO.File.Exists(filePath) Then Return 0

            'Read the WAV file into memory
            wfr = New NAudio.Wave.WaveFileReader(filePath)

            'only process PCM file
            If wfr.WaveFormat.Encoding <> NAudio.Wave.WaveFormatEncoding.Pcm Then Exit Try

            ' Byte count of the samples: SampleCount times bytes per sample. For example, 1000
            ' samples of 16 bits gives 2000 bytes.
            datalen = CType(wfr.SampleCount * (wfr.WaveFormat.BitsPerSample / 8), ULong)
            wfr.Close()
            wfr = Nothing

            fs = New IO.FileStream(filePath, IO.FileMode.Open)

            ' The tag search reads a fixed 512-byte window, so shorter files are rejected before
            ' reading.
            If fs.Length < dataStartBytes.Length Then
                fs.Close()
                fs = Nothing
                Return 0
            End If

            fs.Read(dataStartBytes, 0, dataStartBytes.Length)

            ' The scan stops at 502 so that index + 3 stays inside the 512-byte window.
            For index As Integer = 36 To dataStartBytes.Length - 10 Step 1
                If dataStartBytes(index) = CByte(Asc("d")) And
                   dataStartBytes(index + 1) = CByte(Asc("a")) And
                   dataStartBytes(index + 2) = CByte(Asc("t")) And
                   dataStartBytes(index + 3) = CByte(Asc("a")) Then
                    bFound = True
                    datastart = index + 8
                    Exit For
                End If
            Next

            If Not bFound Then
                csum = 0
                Exit Try
            End If

            If (datalen + datastart) > fs.Length Then
                csum = 0
                Exit Try
            End If

            fs.Seek(datastart, IO.SeekOrigin.Begin)
            ' ReadByte gives 0 to 255 per byte, and the mask keeps only the low 32 bits after each
            ' add. For example, &HFFFFFFFF plus 2 becomes &H00000001.
            For idx = 1 To datalen Step 1
                csum += fs.ReadByte
                csum = csum And &HFFFFFFFFUL 'sacamos el carry 
            Next

        Catch ex As Exception
            csum = 0
        End Try

        If (IsNothing(wfr) = False) Then wfr.Close()
        wfr = Nothing

        If (IsNothing(fs) = False) Then fs.Close()
        fs = Nothing

        dataStartBytes = Nothing

        Return CUInt(csum)

    End Function

    Private Function foAbortAllAudioFileTx() As Collection
        ' The queue is read without the mutex, so the ids are taken from one snapshot of it; a
        ' resize replaces the array and leaves this one whole.
        Dim queue() As sAUDIO_RECORD_TX_INFO = audioTx.queue
        ' An absent or empty queue returns OK without taking the mutex.
        If IsNothing(queue) Then Return NEO_EXIT(NEO_RESULT.OK)
        If queue.Length <= 0 Then Return NEO_EXIT(NEO_RESULT.OK)
        ' Every queued uid is collected, whatever its status; the array overload decides what
        ' happens to each one.
        Dim ids(queue.Length - 1) As UInt32
        For index As Integer = 0 To queue.Length - 1
            ids(index) = queue(index).uid
        Next
        Return foAbortAudioFileTx(ids)
    End Function
    ''' <summary>
    ''' Wraps one uid in a one-element array so all aborts share the same logic.
    ''' </summary>
    Private Function foAbortAudioFileTx(ByVal uid As UInt32)
        Dim ids(0) As UInt32
        ids(0) = uid
        Return foAbortAudioFileTx(ids)
    End Function
    ''' <summary>
    ''' Aborts the queue entries whose uid is in uids; uids that match nothing are ignored. A
    ''' SENDING entry is marked ABORTED, the UDP transfer is stopped, and the entry stays in the
    ''' queue. A WAITING entry is marked ABORTED, moved to done, its aux file deleted and its size
    ''' taken off totalBytes. Entries with any other status are left alone.
    ''' </summary>
    Private Function foAbortAudioFileTx(ByVal uids() As UInt32)

        If IsNothing(uids) Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        If uids.Length <= 0 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        Dim anyActive As Boolean = False

        ' The mutex is held for the whole search-and-remove, so no other holder sees the queue
        ' half-shifted.
        audioTx.mutex.WaitOne()

        ' Sorting changes the caller's array in place. Uids are then handled highest first.
        Array.Sort(uids)
        Array.Reverse(uids)

        If IsNothing(audioTx.queue) = False Then
            For Each uid As UInt32 In uids
                For ii As Integer = 0 To audioTx.queue.Length - 1
                    If audioTx.queue(ii).uid = uid Then
                        If audioTx.queue(ii).status = AUDIO_RECORD_TX_STATUS.SENDING Then
                            'este archivo que queremos abortar ya estaba en transferencia
                            'debemos abortarlo y borrarlo completamente
                            audioTx.queue(ii).status = AUDIO_RECORD_TX_STATUS.ABORTED
                            foUdpFileAbortTransfers()
                            Exit For
                        Else
                            If audioTx.queue(ii).status <> AUDIO_RECORD_TX_STATUS.WAITING Then
                                Exit For
                            End If
                        End If
                        'este archivo que queremos abortar estaba todavia en cola
                        audioTx.queue(ii).status = AUDIO_RECORD_TX_STATUS.ABORTED
                        'lo pasamos a la lista de hecuperados
                        If IsNothing(audioTx.done) Then
                            ' An empty array, so the next grow gives done exactly one slot.
                            ReDim audioTx.done(-1)
                        End If
                        ReDim Preserve audioTx.done(audioTx.done.Length)
                        audioTx.done(audioTx.done.Length - 1) = audioTx.queue(ii)
                        'borramos el archivo
                        TryDeleteFile(audioTx.queue(ii).auxFilePath)
                        'lo quitamos de la lista de enviar
                        For slot As Integer = ii To audioTx.queue.Length - 2
                            audioTx.queue(slot) = audioTx.queue(slot + 1)
                        Next
                        ' Removing the last element leaves a zero-length queue, not Nothing, so
                        ' later loops over it simply do not run.
                        ReDim Preserve audioTx.queue(audioTx.queue.Length - 2)
                        ' The size is read from the copy in done because queue(ii) now holds the
                        ' entry that shifted into that slot.
                        audioTx.totalBytes -= audioTx.done(audioTx.done.Length - 1).auxFileSize
                        Exit For
                    End If
                Next
            Next
        End If

        audioTx.mutex.ReleaseMutex()

        Return NEO_EXIT(NEO_RESULT.OK)

    End Function

    ''' <summary>
    ''' Only validates the request and queues a SET command; the device does the rest. The payload
    ''' is filename, name and desc, each as ASCII followed by a zero byte; characters outside ASCII
    ''' become "?".
    ''' </summary>
    Private Function foAddAudioRecordFile(ByVal filename As String, Optional ByVal name As String = "", Optional ByVal desc As String = "") As Collection

        ' With Resume Next, a statement that raises an error is skipped and execution continues,
        ' so the function can still reach its OK return.
        On Error Resume Next

        'this function only add the file to the sender queue
        If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If EmergencyStatusActive Then
            If EnableAllActionsInEMG = False Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        If name.Length > MAX_AUDIO_RECORD_NAME_LEN Then Return NEO_EXIT(NEO_RESULT.ERROR_NAME_TOO_LONG)
        If desc.Length > MAX_AUDIO_RECORD_DESC_LEN Then Return NEO_EXIT(NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG)

        If filename Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        If name Is Nothing Then name = ""
        If desc Is Nothing Then desc = ""

        Dim data_filename As Byte() = System.Text.Encoding.ASCII.GetBytes(filename)
        ReDim Preserve data_filename(data_filename.Length)
        data_filename(data_filename.Length - 1) = 0
        Dim data_name As Byte() = System.Text.Encoding.ASCII.GetBytes(name)
        ReDim Preserve data_name(data_name.Length)
        data_name(data_name.Length - 1) = 0
        Dim data_desc As Byte() = System.Text.Encoding.ASCII.GetBytes(desc)
        ReDim Preserve data_desc(data_desc.Length)
        data_desc(data_desc.Length - 1) = 0


        ' For example, "a.wav" with name "" and desc "x" gives 6 + 1 + 2 = 9 bytes.
        Dim data(data_filename.Length + data_name.Length + data_desc.Length - 1) As Byte

        Array.Copy(data_filename, 0, data, 0, data_filename.Length)
        Array.Copy(data_name, 0, data, data_filename.Length, data_name.Length)
        Array.Copy(data_desc, 0, data, data_filename.Length + data_name.Length, data_desc.Length)

        Dim bytes As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ADD_AUDIO_RECORD_FILE, UDP_SET, data)
        ' The filename length including its zero byte, 6 in the example above, is passed along
        ' with the command.
        add_Set_Command_NEO240EN(bytes, CType(data_filename.Length, UShort))

        bytes = Nothing
        data_filename = Nothing
        data_name = Nothing
        data_desc = Nothing
        data = Nothing

        Return NEO_EXIT(NEO_RESULT.OK)

    End Function

    ''' <summary>
    ''' The firmware image format is not known here: a file passes when it exists and is not over
    ''' FILE_MAX_LENGHT_BYTES.
    ''' </summary>
    Private Function fCheckValidFirmwareFile(ByVal filename As String) As Boolean
        Return IO.File.Exists(filename) AndAlso New IO.FileInfo(filename).Length <= FILE_MAX_LENGHT_BYTES
    End Function

    ''' <summary>
    ''' The model is not read from the image, so every file is of UNKNOWN model.
    ''' </summary>
    Private Function fGetNeoModelFromFirmwareFile(ByVal filename As String) As NEO_DEVICE_MODELS
        Return NEO_DEVICE_MODELS.UNKNOWN
    End Function

    ''' <summary>
    ''' Uses the same check as any firmware file, so every existing file within the size limit
    ''' counts as frontal firmware.
    ''' </summary>
    Private Function fCheckValidFrontalFW(ByVal filename As String) As Boolean
        Return fCheckValidFirmwareFile(filename)
    End Function

    ''' <summary>
    ''' Always False, so the bundle version check in foSetNEOFirmwareUpdate never rejects a file.
    ''' </summary>
    Private Function fCheckIsBundleFile(ByVal filename As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Works in two steps. With sendFile True, it checks the image and copies it to a numbered aux
    ''' file in workingPath, then starts writing it to the ETX SD card. With sendFile False, it
    ''' sends the update command naming filename, queued three times.
    ''' </summary>
    Private Function foSetNEOFirmwareUpdate(ByVal filename As String, Optional ByVal sendFile As Boolean = True, Optional ByVal abortIfNotSameModel As Boolean = False) As Collection

        On Error GoTo Err_Proc

        Dim destFilepath As String = Nothing
        Dim auxfilename As String = Nothing
        Dim modelCode As NEO_DEVICE_MODELS = NEO_DEVICE_MODELS.UNKNOWN
        Dim bIsFrontal As Boolean = False
        Dim bIsBundle As Boolean = False

        If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If EmergencyStatusActive Then
            If EnableAllActionsInEMG = False Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
            End If
        End If

        If filename Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        If sendFile Then
            'firmware version for neo equipment

            If fCheckValidFirmwareFile(filename) = False Then
                Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_FIRMWARE_FILE)
            End If

            ' The model is always UNKNOWN here, so bIsFrontal takes the validity result, which is
            ' True because the file has just passed that check.
            modelCode = fGetNeoModelFromFirmwareFile(filename)
            If modelCode = NEO_DEVICE_MODELS.UNKNOWN Then
                bIsFrontal = fCheckValidFrontalFW(filename)
            Else
                bIsBundle = fCheckIsBundleFile(filename)
            End If

            If bIsBundle Then
                If neo.deviceInfo.etxFwVer < 103 Then
                    Return NEO_EXIT(NEO_RESULT.DEVICE_NOT_COMPATIBLE_WITH_BUNDLE_FIRMWARE)
                End If
            End If

            If bIsFrontal Then
                If neo.deviceInfo.extension = True Then
                    Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_FIRMWARE_FOR_NEO_EXTENSION)
                End If
            End If

            ' When a model match is required, the model is UNKNOWN and the device's differs, only
            ' a master device is allowed to go on, because the file counts as frontal firmware.
            If abortIfNotSameModel = True And (modelCode <> neo.deviceInfo.modelCode) Then
                If bIsFrontal = True Then
                    If neo.deviceInfo.master = True Then
                        ' proceed
                    Else
                        Return NEO_EXIT(NEO_RESULT.ERROR_DEVICE_MODEL_MISSMATCH)
                    End If
                Else
                    Return NEO_EXIT(NEO_RESULT.ERROR_DEVICE_MODEL_MISSMATCH)
                End If
            End If

            'clear the firmware files
            For i As Integer = 1 To AUDIO_RECORDS_MAX_COUNT Step 1
                ' Slot names put a two-digit number before the extension, for example "name.ext"
                ' becomes "name01.ext". A slot equal to the source path is skipped. The loop stops
                ' at the first slot for which TryDeleteFile returns True; otherwise destFilepath
                ' is left at the last slot tried.
                auxfilename = DEFAULT_FIRMWARE_AUX_FILENAME
                auxfilename = System.IO.Path.GetFileNameWithoutExtension(auxfilename) & i.ToString("00") & System.IO.Path.GetExtension(auxfilename)
                destFilepath = System.IO.Path.Combine(Me.workingPath, auxfilename)
                If filename = destFilepath Then
                    Continue For
                End If
                If TryDeleteFile(destFilepath) Then
                    Exit For
                End If
            Next

            ' The same file name is removed from the ETX SD card before the new copy is uploaded.
            foUdpFileDeleteFromETXSD(System.IO.Path.GetFileName(destFilepath))

            Threading.Thread.Sleep(10)

            ' File.Copy does not overwrite, so if the chosen slot still exists the error goes to
            ' Err_Proc and UNKNOWN_ERROR is returned.
            IO.File.Copy(filename, destFilepath)
            Return foUdpFileStartWrite(destFilepath, SD_CARDS.ETX, True)

        Else

            'send the EOT
            If neo.deviceInfo.etxFwVer >= 124 Then

                ' From device firmware 124 on, calls more than 2 s apart start a fresh attempt
                ' with retries reset to 0. For example, calls at 0 s and 1.5 s keep the count, but
                ' a third at 3.6 s resets it.
                Dim tdif = DateTime.Now - firmware_update_control.dtLast
                If tdif.TotalSeconds > 2.0 Then
                    firmware_update_control.working = False
                End If
                If firmware_update_control.working = False Then
                    firmware_update_control.retries = 0
                End If
                firmware_update_control.working = True 'se comienza el intento
                firmware_update_control.filename = filename
                firmware_update_control.sendfile = sendFile
                firmware_update_control.dtLast = DateTime.Now

            End If

            ' Only the file name part is checked against FILE_NAME_NEO_MAX_LEN, but the payload
            ' below carries the whole string passed in.
            If System.IO.Path.GetFileName(filename).Length > FILE_NAME_NEO_MAX_LEN Then
                Return NEO_EXIT(NEO_RESULT.ERROR_FILENAME_TOO_LONG)
            End If

            ' One byte per character plus a zero terminator. CByte throws for a character code
            ' above 255, which leads to Err_Proc.
            Dim data_send(filename.Length) As Byte
            For index As Integer = 0 To data_send.Length - 2
                data_send(index) = CByte(AscW(filename(index)))
            Next
            data_send(data_send.Length - 1) = 0

            Dim bytes As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_NEO_FIRMWARE_UPDATE, UDP_SET, data_send)
            ' The same command is queued three times, 10 ms apart.
            add_Set_Command_NEO240EN(bytes, Nothing, Nothing, True, True)
            Threading.Thread.Sleep(10)
            add_Set_Command_NEO240EN(bytes, Nothing, Nothing, True, True)
            Threading.Thread.Sleep(10)
            add_Set_Command_NEO240EN(bytes, Nothing, Nothing, True, True)

            data_send = Nothing
            bytes = Nothing

            Return NEO_EXIT(NEO_RESULT.OK)

        End If

' Any runtime error after On Error GoTo lands here and returns UNKNOWN_ERROR.
Err_Proc:

        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)

    End Function

#End Region

End Class
