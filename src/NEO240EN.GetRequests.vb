' Builds request frames for a NEO240EN device and hands them to the command queues. Most members
' encode a command id and a small payload with convert_Command_To_NEO240EN_Protocol, pass it to
' add_Get_Command_NEO240EN or add_Set_Command_NEO240EN, and return at once. The replies are
' processed outside these methods. A few methods block instead: foGetAcsiFirmwareFiles and
' foGetDeviceTime poll shared fields for up to about one second, and foGetExtraInfo waits on
' th.recieving for a file download. Many requests pick a command variant or return early based on
' neo.deviceInfo.etxFwVer, so the device info should already be loaded before they are called.
Option Strict Off
Option Explicit On

Imports MELDAREL.Tools

Partial Public Class NEO240EN

    ''' <summary>
    ''' Latest device clock value, read by foGetDeviceTime once neo_device_date_time_received
    ''' becomes true; no method in this file assigns it.
    ''' </summary>
    Dim neo_device_date_time As DateTime




#Region "------------- FIRMWARE UPDATE -------------"

    ''' <summary>
    ''' Accepts either a file name ending in ".bin" or a six-character version such as "v01.02", and
    ''' sends the target addresses, a zero separator and the ASCII file name. For example, addrs
    ''' {1,3} with "v01.02" and CheckFwVersion False gives the name "v01_02.bin". The array then
    ''' holds 2+10+2 = 14 bytes: 1, 3, 0, the ten name bytes and a trailing 0 left over from the
    ''' ReDim upper bound.
    ''' </summary>
    Private Function foSetAcsiFirmwareUpdate(addrs() As Byte, fwFileOrVer As String, ByVal CheckFwVersion As Boolean) As Collection

        ' Under Resume Next, a statement that raises an error is skipped and execution continues
        ' with the following one.
        On Error Resume Next

        If Not Connected Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)

        If addrs Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        If addrs.Length <= 0 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        ' The number of addresses is capped by ACSI_MAX_DEVICES, and each address must lie in
        ' 1..8.
        If addrs.Length > ACSI_MAX_DEVICES Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        For Each a As Byte In addrs
            If a < 1 Or a > 8 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        Next

        If fwFileOrVer Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        ' Six characters is the minimum for both accepted forms: a version "vXX.YY", or a name
        ' with at least two characters before ".bin".
        If fwFileOrVer.Length < 6 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        ' The extension is taken from the trimmed, lowercased text, so ".BIN" matches too. fname
        ' still keeps the argument exactly as given.
        Dim ext As String = fwFileOrVer.Trim.ToLower.Substring(fwFileOrVer.Trim.Length - 4)
        Dim fname As String = fwFileOrVer

        If ext <> ".bin" Then

            fname = String.Empty
            ' Longer version text is cut to its first six characters, so "v01.02abc" is treated as
            ' "v01.02".
            If fwFileOrVer.Length > 6 Then fwFileOrVer = fwFileOrVer.Substring(0, 6)
            If fwFileOrVer.Length <> 6 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

            ' Required layout: 'v' at index 0, '.' at index 3, and an alphanumeric character at
            ' indexes 1, 2, 4 and 5.
            If fwFileOrVer.ToLower()(0) <> "v" Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            If fwFileOrVer.ToLower()(3) <> "." Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

            Dim charCode As Integer

            charCode = AscW(fwFileOrVer.ToLower()(1))
            ' Codes 48-57 are '0'-'9' and 97-122 are 'a'-'z'. Because the text is lowercased
            ' first, uppercase letters also pass.
            If (charCode < 48 Or charCode > 57) And (charCode < 97 Or charCode > 122) Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            charCode = AscW(fwFileOrVer.ToLower()(2))
            If (charCode < 48 Or charCode > 57) And (charCode < 97 Or charCode > 122) Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            charCode = AscW(fwFileOrVer.ToLower()(4))
            If (charCode < 48 Or charCode > 57) And (charCode < 97 Or charCode > 122) Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
            charCode = AscW(fwFileOrVer.ToLower()(5))
            If (charCode < 48 Or charCode > 57) And (charCode < 97 Or charCode > 122) Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

            If CheckFwVersion Then
                ' The firmware list is fetched on demand, which blocks for up to about one second
                ' while waiting for the reply.
                If neo.acsi.firmwareFiles Is Nothing Then foGetAcsiFirmwareFiles()
                If neo.acsi.firmwareFiles Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
                If neo.acsi.firmwareFiles.Length <= 0 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

                For Each f As sNEO240EN_ACSI_FIRMWARE_UPDATE In neo.acsi.firmwareFiles
                    ' The comparison is exact and uses the truncated but not lowercased text. When
                    ' no entry matches, fname stays empty and the length check below rejects the
                    ' request.
                    If f.fwVer = fwFileOrVer Then
                        fname = f.fileName
                        Exit For
                    End If
                Next
            Else
                ' Without a list lookup, the file name is derived directly from the version:
                ' "v01.02" becomes "v01_02.bin".
                fname = fwFileOrVer.Replace(".", "_").Trim & ".bin"
            End If

            If fname.Length <= 0 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        End If

        Dim extFirm() As Byte = System.Text.Encoding.ASCII.GetBytes(fname)
        Dim fileData() As Byte
        ReDim fileData(addrs.Length + extFirm.Length + 1)
        Array.Copy(addrs, 0, fileData, 0, addrs.Length)
        fileData(addrs.Length) = 0
        Array.Copy(extFirm, 0, fileData, addrs.Length + 1, extFirm.Length)

        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ACSI_FIRMWARE_UPDATE, UDP_SET, fileData)
        ' OK only means the frame was queued. It says nothing about whether the device accepted or
        ' finished the update.
        add_Set_Command_NEO240EN(snd, 0)

        snd = Nothing
        extFirm = Nothing
        fileData = Nothing

        Return NEO_EXIT(NEO_RESULT.OK)

    End Function

#End Region

#Region "/********* IMPORTAR ZONE MANAGER EXTRA INFO ************/"
    ''' <summary>
    ''' Puts the given file in place as ZMExtraInfoControl.fileName, marks it as pending under the
    ''' control's semaphore, and starts a file upload tagged IMPORT_ZM_EXTRA_INFO. When internal is
    ''' True, the existing controlled copy is sent again instead of the argument.
    ''' </summary>
    Private Function foImportZoneManagerExtraInfo(filename As String, internal As Boolean) As Collection


        ' Any runtime error jumps to claveErr, which releases the semaphore only if this method
        ' still holds it, then reports UNKNOWN_ERROR.
        On Error GoTo claveErr
        Dim zmExtraInfoControlLocked As Boolean = False

        'If it is importing, file, the zm extra info file is not forced to be used, if it not collide with a sending file transfer
        ' different
        'from the zm extra info

        If Not Connected Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
        If Not System.IO.File.Exists(filename) Then Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
        If Not fCheckValidZoneManagerExtraInfo(filename) Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
        ' Busy rules: any receive in progress blocks the import, and so does a send of another
        ' kind. A send of this same kind is aborted so the new one can replace it.
        If th.recieving Then Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        If th.sending And th.internalOpCode <> FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then Return NEO_EXIT(NEO_RESULT.ERROR_SYSTEM_BUSY)
        If th.sending And th.internalOpCode = FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO Then foUdpFileAbortTransfers_Local()

        Dim fl As New System.IO.FileInfo(filename)
        ' Files larger than 256000 bytes are refused.
        If fl.Length > 256000 Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)

        If internal Then
            filename = IO.Path.GetFullPath(Me.ZMExtraInfoControl.fileName)
        Else
            filename = IO.Path.GetFullPath(filename)
        End If

        ' When the resolved path differs from the control path, the old copy is deleted first
        ' because File.Copy without the overwrite flag fails if the target exists.
        If filename <> ZMExtraInfoControl.fileName Then
            If System.IO.File.Exists(ZMExtraInfoControl.fileName) Then System.IO.File.Delete(ZMExtraInfoControl.fileName)
            System.IO.File.Copy(filename, ZMExtraInfoControl.fileName)
        End If

        ' The flag writes happen under the semaphore. zmExtraInfoControlLocked records ownership
        ' so the error path never releases a semaphore it does not hold.
        ZMExtraInfoControl.semaphore.WaitOne()
        zmExtraInfoControlLocked = True
        ZMExtraInfoControl.sending = True
        ZMExtraInfoControl.sentOK = False
        ZMExtraInfoControl.sendError = False
        ZMExtraInfoControl.changes2send = True
        ZMExtraInfoControl.semaphore.Release()
        zmExtraInfoControlLocked = False
        ' Firmware below 124 receives the file under ZM_EXTRA_INFO_FILENAME; newer firmware uses
        ' ZM_EXTRA_INFO_IMPORT_FILENAME.
        If neo.deviceInfo.etxFwVer < 124 Then
            foUdpFileStartWrite(ZMExtraInfoControl.fileName, ZM_EXTRA_INFO_FILENAME, 1, False, FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO)
        Else
            foUdpFileStartWrite(ZMExtraInfoControl.fileName, ZM_EXTRA_INFO_IMPORT_FILENAME, 1, False, FILE_INTERNAL_OP_CODE.IMPORT_ZM_EXTRA_INFO)
        End If

        Return NEO_EXIT(NEO_RESULT.OK)

claveErr:
        If zmExtraInfoControlLocked Then ZMExtraInfoControl.semaphore.Release()
        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function

#End Region

    ''' <summary>
    ''' Unlike the other requests, this frame skips the command queues and goes straight to the
    ''' broadcast or unicast socket, depending on NEO240EN_Broadcast_Mode.
    ''' </summary>
    Private Sub sendDummyCommand()
        On Error Resume Next
        Dim data() As Byte
        data = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_DUMMY, UDP_SET, Nothing)
        If NEO240EN_Broadcast_Mode Then
            sckBroadcast.SendData(data)
        Else
            sckUnicast.SendData(data)
        End If

        data = Nothing
    End Sub

    ''' <summary>
    ''' The payload is a single byte holding repeat, 1 when omitted.
    ''' </summary>
    Friend Sub foGetAmpSupervisionData(Optional ByVal repeat As Byte = 1)
        Dim data() As Byte
        ReDim data(0)
        data(0) = repeat
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_AMP_SUPERVISION_DATA, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing
        data = Nothing
    End Sub

#Region "--------------- FIRMWARE UPDATE -----------"

    ''' <summary>
    ''' Fills neo.acsi.firmwareFiles through a request-and-wait cycle. Firmware below 118 gets a
    ''' zero-length array, so callers see an empty list rather than Nothing.
    ''' </summary>
    Private Function foGetAcsiFirmwareFiles() As Collection

        On Error Resume Next

        If neo.deviceInfo.etxFwVer < 118 Then
            ReDim neo.acsi.firmwareFiles(-1)
            Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPORTED_OPERATION_IN_FW_VER)
        End If

        ' Clearing the list is what lets the wait loop detect a fresh reply. A stale list would
        ' end the wait immediately.
        neo.acsi.firmwareFiles = Nothing

        Dim sndData() As Byte
        sndData = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ACSI_FIRMWARE_FILES, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(sndData, False)
        sndData = Nothing

        ' The list is checked every 50 ms, at most 20 times, so the wait ends after about one
        ' second and returns ERROR_TIMEOUT if the list is still Nothing.
        Dim remainingMs As Int16 = 1000
        While neo.acsi.firmwareFiles Is Nothing And remainingMs > 0
            System.Threading.Thread.Sleep(50)
            remainingMs = remainingMs - 50
        End While
        If (neo.acsi.firmwareFiles Is Nothing) Then Return NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)

        Return NEO_EXIT(NEO_RESULT.OK)

    End Function
#End Region

    ''' <summary>
    ''' Only sent when connected and the firmware is version 124 or later.
    ''' </summary>
    Private Sub foGetETXCommConfig()

        If Not Connected Then Return
        If neo.deviceInfo.etxFwVer < 124 Then Return

        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ETX_COMM_CONFIG, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub


    ''' <summary>
    ''' Downloads EXTRA_INFO_FILENAME from the device SD card, waits for the transfer to finish, and
    ''' parses it into col as 100-byte records. On failure col is set to Nothing.
    ''' </summary>
    Private Function foGetExtraInfo(ByRef col As Collection) As Collection


        Dim res As sNEO240EN_EXTRA_INFO

        On Error GoTo claveErr

        Dim buffer(99) As Byte
        Dim i As Integer

        If Not Connected Then GoTo claveErr

        ' The old local copy is deleted first, so the existence check after the wait only succeeds
        ' on a fresh download.
        If System.IO.File.Exists(EXTRA_INFO_FILENAME) Then System.IO.File.Delete(EXTRA_INFO_FILENAME)
        foUdpFileReadFromETXSD(EXTRA_INFO_FILENAME, "", "")
        ' This wait has no time limit; it ends only when th.recieving becomes false.
        While th.recieving
            System.Threading.Thread.Sleep(10)
        End While
        If Not System.IO.File.Exists(EXTRA_INFO_FILENAME) Then GoTo claveErr

        col = New Collection
        Dim fl As System.IO.FileStream = System.IO.File.OpenRead(EXTRA_INFO_FILENAME)
        If fl Is Nothing Then GoTo claveErr
        ' The record count is the file length divided by 100 and converted to Integer, so a
        ' 300-byte file gives 3 records.
        Dim tamArch As Integer = fl.Length / 100
        For i = 1 To tamArch
            fl.Read(buffer, 0, 100)
            ' Each record is 100 bytes and byte 99 holds a checksum of the first 99.
            ' Records whose checksum fails are skipped without any error.
            If buffer(99) = CheckSum(buffer, 99) Then
                res.type = buffer(0)
                ' The id is stored big-endian in bytes 1-2 and reversed in place for BitConverter.
                ' For example, bytes 0x01 0x2C become 2C 01, which reads as 0x012C = 300.
                Array.Reverse(buffer, 1, 2)
                res.id = BitConverter.ToUInt16(buffer, 1)
                ' The name occupies bytes 3-34 and the description bytes 35-98. Any padding bytes
                ' remain part of the resulting strings.
                res.name = System.Text.Encoding.ASCII.GetString(buffer, 3, 32)
                res.descr = System.Text.Encoding.ASCII.GetString(buffer, 35, 64)
                col.Add(res)
            End If
        Next

        fl.Close()
        fl = Nothing
        buffer = Nothing
        res = Nothing

        Return NEO_EXIT(NEO_RESULT.OK)


' On every failure, the ByRef col is set to Nothing, so callers should test it as well as the
' result.
claveErr:

        fl = Nothing
        col = Nothing
        buffer = Nothing
        res = Nothing

        Return NEO_EXIT(NEO_RESULT.UNKNOWN_ERROR)
    End Function


    ''' <summary>
    ''' Requests log 1 starting at index 1. The log data arrives later, so the returned collection
    ''' carries only the request outcome plus a "state" entry of 1. Under Resume Next, an Add that
    ''' fails (for example on a duplicate key) is skipped.
    ''' </summary>
    Private Function foGetErrorLog() As Collection
        On Error Resume Next
        Dim col As Collection
        col = New Collection
        col = foGetLog(1, 1)
        col.Add(1, "state")
        Return col
    End Function

    ''' <summary>
    ''' Same pattern as foGetErrorLog, but for log 2.
    ''' </summary>
    Private Function foGetSystemLog() As Collection
        On Error Resume Next
        Dim col As Collection
        col = New Collection
        col = foGetLog(2, 1)
        col.Add(1, "state")
        Return col
    End Function

    ''' <summary>
    ''' The two-byte payload is the log number and the start index. The frame goes through the set
    ''' queue even though it is built as UDP_GET, and NEO240EN_DATA_ON_DATE is cleared afterwards.
    ''' </summary>
    Private Function foGetLog(ByVal logNum As Byte, ByVal index As Byte) As Collection
        On Error Resume Next

        If (Not Connected) Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)

        Dim data() As Byte
        ReDim data(1)
        data(0) = logNum
        data(1) = index

        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_LOG, UDP_GET, data)
        add_Set_Command_NEO240EN(snd, 0)
        NEO240EN_DATA_ON_DATE = False

        snd = Nothing
        data = Nothing


        Return NEO_EXIT(NEO_RESULT.OK)


    End Function


    ''' <summary>
    ''' The timer period depends on ConnectedFromSime. The method does nothing when tmrVumetersRead
    ''' has not been created.
    ''' </summary>
    Public Sub startVumetersRead(ByVal read_mode_local As Boolean)

        If tmrVumetersRead Is Nothing Then Exit Sub

        If ConnectedFromSime Then
            tmrVumetersRead.Interval = VUM_READ_PERIOD_FROM_SIME
        Else
            tmrVumetersRead.Interval = VUM_READ_PERIOD
        End If

        tmrVumetersRead.Start()
        vumeters_read_mode_local = read_mode_local

    End Sub

    Public Sub stopVumetersRead()

        If tmrVumetersRead Is Nothing Then Exit Sub

        tmrVumetersRead.Stop()

    End Sub

    'Actualiaza los datos de la placa de NEO, leyendo de a uno los bloques de datos
    Private Sub foGetNeoFullConfig()

        ' Setting every local data version to -1 makes each block differ from the device's
        ' version. Together with clearing NEO240EN_DATA_ON_DATE and switching tmrParamUpdater to
        ' the fast period, this only schedules a reload; nothing is requested here.
        Dim i As Integer
        For i = 0 To NEO240EN_DATA_VERSION_IN_DLL.Length - 1
            NEO240EN_DATA_VERSION_IN_DLL(i) = -1
        Next

        NEO240EN_DATA_ON_DATE = False
        tmrParamUpdater.Interval = TIMER_PERIOD_FAST

    End Sub

    Private Sub foGetGPIOStatus()
        '20010
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_GPIO_STATUS, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing
    End Sub

    ''' <summary>
    ''' channel is 1-based on input and sent 0-based, so channel 3 goes out as 2.
    ''' </summary>
    Private Sub foGetAdauChannelConfig(ByVal in_out As Byte, ByVal channel As Byte)
        '20006
        Dim data() As Byte, snd As Byte()
        ReDim data(1)
        data(0) = in_out
        data(1) = channel - 1
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ADAU_CHANNEL_CONFIG, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        data = Nothing
        snd = Nothing
    End Sub

    Private Sub foGetAdauOtherConfig()
        '20007
        Dim snd As Byte()
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ADAU_OTHER_CONFIG, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
    End Sub

    Private Sub foGetCobranetConfig()
        '20008
        Dim snd As Byte()
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_COBRANET_CONFIG, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
    End Sub

    Private Sub foGetNeoDeviceInfo()
        '20012
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_NEO_DEVICE_INFO, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing
    End Sub

    Private Sub foGetGPCInfo()
        '20014
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_GPC_INFO, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing
    End Sub

    ''' <summary>
    ''' startId is sent as two big-endian bytes: 258 becomes 0x01 0x02. Firmware below 108 gets the
    ''' old command with no payload. Otherwise the SIME variant is chosen first (firmware 123 or
    ''' later while ConnectedFromSime), then V2 from FW_1_25, and the plain status command with
    ''' payload in all remaining cases.
    ''' </summary>
    Private Sub foGetZonesStatus(startId As UInt16)

        '20016
        Dim data As Byte()

        data = BitConverter.GetBytes(startId)
        Array.Reverse(data)

        Dim snd As Byte()
        If neo.deviceInfo.etxFwVer < 108 Then
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ZONES_STATUS, UDP_GET, Nothing)
        Else
            If neo.deviceInfo.etxFwVer >= 123 And ConnectedFromSime Then
                snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ZONES_FROM_SIME, UDP_GET, data)
            ElseIf neo.deviceInfo.etxFwVer >= FW_VER.FW_1_25 Then
                snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ZONES_STATUS_V2, UDP_GET, data)
            Else
                snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ZONES_STATUS, UDP_GET, data)
            End If
        End If
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub

    Private Sub foGetSourcesStatus(startId As Byte)
        '20028
        Dim data() As Byte, snd As Byte()
        ReDim data(0)
        data(0) = startId
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_SOURCES_STATUS, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing
    End Sub

    Private Sub foGetSourcesCNStatus()

        '20038
        Dim data() As Byte, snd As Byte()
        ReDim data(0)
        data(0) = 0
        ' From FW_1_21 the request carries a zero start byte; earlier firmware gets no payload.
        If neo.deviceInfo.etxFwVer >= FW_VER.FW_1_21 Then
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_SOURCES_CN_STATUS, UDP_GET, data)
        Else
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_SOURCES_CN_STATUS, UDP_GET, Nothing)
        End If

        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing
    End Sub

    Private Sub foGetSourcesBroadcast()
        '20039
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_SOURCES_BROADCAST, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing
    End Sub

    ''' <summary>
    ''' Same big-endian start id as the zones request. The SIME variant is picked from the
    ''' connection type alone, with no firmware check.
    ''' </summary>
    Private Sub foGetOutputsStatus(startId As UInt16)


        Dim data() As Byte
        data = BitConverter.GetBytes(startId)
        Array.Reverse(data)


        Dim snd As Byte()
        If ConnectedFromSime Then
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_OUTPUTS_FROM_SIME, UDP_GET, data)
        Else
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_OUTPUTS_STATUS, UDP_GET, data)
        End If

        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing
    End Sub

    Private Sub foGetEventsStatus()
        '20018
        Dim snd As Byte()
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_EVENTS_STATUS, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
    End Sub

    Private Sub foGetInstalledTriggers(startIndex As Byte)


        Dim data() As Byte, snd As Byte()

        ReDim data(0)
        data(0) = startIndex

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_INSTALLED_TRIGGERS, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing

    End Sub

    ''' <summary>
    ''' This overload and the matching ones below start listing from index 1.
    ''' </summary>
    Private Sub foGetInstalledTriggers()
        foGetInstalledTriggers(1)
    End Sub

    Private Sub foGetInstalledConditions(startIndex As Byte)


        Dim data() As Byte, snd As Byte()
        ReDim data(0)
        data(0) = startIndex

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_INSTALLED_CONDITIONS, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing

    End Sub

    Private Sub foGetInstalledConditions()
        foGetInstalledConditions(1)
    End Sub

    Private Sub foGetInstalledActions(startIndex As Byte)

        Dim data() As Byte, snd As Byte()

        ReDim data(0)
        data(0) = startIndex

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_INSTALLED_ACTIONS, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing

    End Sub

    Private Sub foGetInstalledActions()
        foGetInstalledActions(1)
    End Sub
    Private Sub foGetInstalledEvents(startIndex As Byte)


        Dim data() As Byte, snd As Byte()
        ReDim data(0)
        data(0) = startIndex

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_INSTALLED_EVENTS, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing

    End Sub

    Private Sub foGetInstalledEvents()
        foGetInstalledEvents(1)
    End Sub

    ''' <summary>
    ''' Builds the result locally without any device traffic. Relay entries start at index 1, so
    ''' neo.reles(0) is never reported, and the keys take the form "contactLock24V@1",
    ''' "contactLock24V@2" and so on.
    ''' </summary>
    Private Function foGetDataCommand() As Collection

        Dim i As Integer, Col As Collection

        Col = New Collection

        Col.Add(1, "state")
        Col.Add(NEO240EN_CONECTADO, "stateDevice")

        For i = 1 To neo.reles.Length - 1
            Col.Add(neo.reles(i), "contactLock24V@" & CStr(i))
        Next

        Return Col

    End Function


    Private Sub foGetLineSupervisionInfo()
        '20017
        Dim snd As Byte()
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_LINE_SUPERVISION_INFO, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
    End Sub

    Private Sub foGetAudioRecordList()
        '20023
        Dim snd As Byte()
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_AUDIO_RECORD_LIST, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
    End Sub

    Private Sub foGetAudioRecordInfo(id As String)
        '20024

        Dim snd As Byte(), dataSend() As Byte

        ' The id is sent as ASCII followed by a zero terminator: "rec1" becomes 5 bytes.
        dataSend = System.Text.Encoding.ASCII.GetBytes(id)
        ReDim Preserve dataSend(dataSend.Length)
        dataSend(dataSend.Length - 1) = 0

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_AUDIO_RECORD_INFO, UDP_GET, dataSend)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        dataSend = Nothing


    End Sub
    Private Sub foGetInstalledPresets(startIndex As Byte)

        Dim snd As Byte(), data() As Byte
        ReDim data(0)
        data(0) = startIndex

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_INSTALLED_PRESETS, UDP_GET, data)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        data = Nothing

    End Sub

    Private Sub foGetAmpSupervisionConfig()

        Dim snd As Byte()
        ' Firmware below 119 uses the _OLD command code.
        If neo.deviceInfo.etxFwVer < 119 Then
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_AMP_SUPERVISION_CONFIG_OLD, UDP_GET, Nothing)
        Else
            snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_AMP_SUPERVISION_CONFIG, UDP_GET, Nothing)
        End If

        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub

    Private Sub foGetAcsiDevices()

        Dim snd As Byte()
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ACSI_DEVICES, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
    End Sub


    ''' <summary>
    ''' Requests button data for one ACSI device at a time. It runs only once the device table
    ''' version matches the device, and only if some device's btnDataVersion is behind. When nothing
    ''' is pending, the local ACSI_BUTTONS version is marked current instead. If a nonzero startAddr
    ''' is passed, the scan is skipped and allUpToDate stays False, so the request is sent.
    ''' </summary>
    Private Sub foGetAcsiButtonConfig(Optional ByVal startAddr As Byte = 0)

        ' These Static values persist across calls. Together they keep the same address from being
        ' requested again within 2000 ms.
        Static lastSent As DateTime = DateTime.Now
        Static lastAddr As Byte = 0 'Lo pongo para que siempre pida a la placa, 
        Dim snd As Byte()
        Dim dataSend() As Byte
        Dim allUpToDate As Boolean

        If neo.deviceInfo.etxFwVer < 110 Then Exit Sub

        'Ver si ya se actulizo la tabla.
        If NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_DEVICES) <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_DEVICES) Then Exit Sub

        If neo.acsi.devices Is Nothing Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_BUTTONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_BUTTONS)
            Exit Sub
        End If
        If startAddr = 0 Then
            allUpToDate = True
            For Each dev As sNEO240EN_ACSI_DEVICES_TABLE_INFO In neo.acsi.devices
                If dev.btnDataVersion <> NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_BUTTONS) Then
                    startAddr = dev.addr
                    allUpToDate = False
                    Exit For
                End If
            Next
        End If

        'No hay botonera configurada o ya transfirio todos los botones.
        If allUpToDate Then
            NEO240EN_DATA_VERSION_IN_DLL(NEO_DATA_VERSIONS.ACSI_BUTTONS) = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.ACSI_BUTTONS)
            Exit Sub
        End If

        'Para evitar ciclos infinitos.
        If lastAddr = startAddr And (DateTime.Now - lastSent).TotalMilliseconds < 2000 Then Exit Sub

        ReDim dataSend(0)

        dataSend(0) = startAddr
        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_ACSI_BUTTON_CONFIG, UDP_GET, dataSend)
        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing
        dataSend = Nothing

        lastSent = DateTime.Now
        lastAddr = startAddr

    End Sub

    ''' <summary>
    ''' Not requested from firmware below 118.
    ''' </summary>
    Private Sub foGetSystemFlags()

        If neo.deviceInfo.etxFwVer < 118 Then Return
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_SYS_STATUS_FLAGS, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub


    Private Sub foGetSerialPortsConfig()

        If Not Connected Then Return
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_SERIAL_PORTS_CONFIG, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub

    Private Sub foGetVCCConfig()

        If Not Connected Then Return
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_VCC_CONFIG, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub

    ''' <summary>
    ''' Queues a time request and polls every 100 ms, at most 10 times. On success the time is
    ''' copied to deviceDateTime. On timeout deviceDateTime is left untouched and ERROR_TIMEOUT is
    ''' returned.
    ''' </summary>
    Public Function foGetDeviceTime(ByRef deviceDateTime As DateTime) As Collection

        Dim snd As Byte()
        Dim remainingMs As Integer = 1000

        If Not Connected Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
        If neo.deviceInfo.etxFwVer < FW_VER.FW_1_20 Then Return NEO_EXIT(NEO_RESULT.ERROR_UNSUPORTED_OPERATION_IN_FW_VER)

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_DEVICE_TIME, UDP_GET, Nothing)
        ' The flag is cleared before queueing so a reply from an earlier call cannot satisfy this
        ' wait. It is cleared again after use.
        neo_device_date_time_received = False


        add_Get_Command_NEO240EN(snd, False)

        snd = Nothing

        While Not neo_device_date_time_received And remainingMs > 0
            System.Threading.Thread.Sleep(100)
            remainingMs -= 100
        End While

        If Not neo_device_date_time_received Then Return NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)

        neo_device_date_time_received = False
        deviceDateTime = neo_device_date_time

        Return NEO_EXIT(NEO_RESULT.OK)

    End Function

    Private Sub foGetFlexnetConfiguration(Optional ByVal firstId As Byte = 0)

        If Not Connected Then Return
        If neo.deviceInfo.etxFwVer < FW_VER.FW_1_21 Then Return

        Dim dataSend() As Byte = Nothing
        Dim snd As Byte()

        ' Only a master sends a start id. A non-master sends the request with no payload.
        If neo.deviceInfo.master Then
            If firstId = 0 Then
                ' By default the request starts at id 2. It begins at the first slave whose
                ' paramVer lags the FLEXNET version, mapped to id i+2: if slaves 0 and 1 are
                ' current and slave 2 is stale, firstId is 4.
                firstId = 2
                If Not neo.flexnetSlaves Is Nothing Then
                    For i = 0 To neo.flexnetSlaves.Length - 1
                        If Not Me.neo.flexnetSlaves(i).paramVer = NEO240EN_DATA_VERSION_IN_NEO(NEO_DATA_VERSIONS.FLEXNET) Then
                            firstId = i + 2
                            Exit For
                        End If
                    Next
                End If
            End If
            ReDim dataSend(0)
            dataSend(0) = firstId
        End If

        snd = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_FLEXNET_DEVICE_INFO, UDP_GET, dataSend)
        add_Get_Command_NEO240EN(snd, False)

        dataSend = Nothing
        snd = Nothing
    End Sub

    Private Sub foGetExtensionZoneManager()

        If Not Connected Then Return
        If neo.deviceInfo.etxFwVer < FW_VER.FW_1_21 Then Return
        If Me.neo.deviceInfo.master Then Return


        'Solo lo pide si no esta basado en maquinas ya que las zonas se configuran  en la master
        Dim snd As Byte() = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_GET_NEO_EXTENSION_ZM, UDP_GET, Nothing)
        add_Get_Command_NEO240EN(snd, False)
        snd = Nothing

    End Sub


End Class
