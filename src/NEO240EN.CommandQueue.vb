Imports System.IO
Imports System.Threading

Partial Class NEO240EN
    ''' <summary>
    ''' Guards list_Set_Command_NEO240EN. Each holder releases it exactly once, including on errors.
    ''' </summary>
    Private Semaforo_Lista_Set_NEO240EN As Semaphore
    Private Semaforo_Lista_Get_NEO240EN As Semaphore
    Dim sckBroadcast As Tools.UDPBroadcast
    Dim list_Get_Command_NEO240EN As Collection

#Region " Manejo de Lista de Comandos "
    Private Sub procesa_ETX_Comm_Read_Registers_v1(ByRef command() As Byte)
        'Comando received:            ETX Read Registers command reply (v1):
        ' Byte     Description
        ' 8:135    128 bytes of register contents
        '----------------------------------------------------------------------------
        ' note: This command reply is only supported in older firmware version. The response has been omitted from v2.
        '----------------------------------------------------------------------------
        Dim payloadStart As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim i As Integer
        Dim array_index() As Byte
        Dim array_value() As Byte

        If command Is Nothing Then Return
        ' A v1 reply needs 8 header bytes plus 128 values. Indices 0-127 are generated here
        ' because this reply carries values only.
        If command.Length < payloadStart + 128 Then Return
        ReDim array_index(128 - 1)
        ReDim array_value(128 - 1)
        System.Array.Copy(command, payloadStart, array_value, 0, 128)

        For i = 0 To 128 - 1
            array_index(i) = i
        Next
        RaiseEvent evCommToolRegValReceived(array_index, array_value)
    End Sub
    Private Sub procesa_ETX_Comm_Read_Registers_v2(ByRef command() As Byte)
        'Comando received:            ETX Read Registers command reply (v2):
        'Byte    Description
        '  8 - 265    128 pairs address-value; address and value are 1 byte each
        '----------------------------------------------------------------------------
        Dim payloadStart As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        Dim i As UInt16
        Dim length As UInt16
        Dim array_index() As Byte
        Dim array_value() As Byte

        If command Is Nothing Then Return
        If command.Length <= payloadStart Then Return
        ' Each pair is an address followed by a value, so 264 bytes give (264 - 8) / 2 = 128
        ' pairs.
        length = (command.Length - payloadStart) / (1 + 1)
        ReDim array_index(length - 1)
        ReDim array_value(length - 1)
        For i = 0 To length - 1
            array_index(i) = command(payloadStart + 2 * i)
            array_value(i) = command(payloadStart + 1 + 2 * i)
        Next
        RaiseEvent evCommToolRegValReceived(array_index, array_value)
    End Sub
    Private Sub procesa_EPS_Last_Readback(ByRef command() As Byte)
        Dim DataPointer As UInt16 = NEO240EN_COMMAND_HEADER_SIZE
        ' ' GET subcommands
        ' 65280 ' Used to get power configuration.
        ' ' GET / (SET response) subcommands
        ' 65281 ' Used to get power on/off readback.

        If DataPointer + 6 > command.Length Then Return

        ' Six readback bytes follow the 8-byte header, so replies shorter than 14 bytes are
        ' ignored.
        neo.powerConfig.last_readback.mainNC = command(DataPointer)
        DataPointer += 1
        neo.powerConfig.last_readback.mainNO = command(DataPointer)
        DataPointer += 1
        neo.powerConfig.last_readback.battNC = command(DataPointer)
        DataPointer += 1
        neo.powerConfig.last_readback.battNO = command(DataPointer)
        DataPointer += 1
        neo.powerConfig.last_readback.chgNC = command(DataPointer)
        DataPointer += 1
        neo.powerConfig.last_readback.chgNO = command(DataPointer)
        DataPointer += 1
        neo.powerConfig.last_readback.timestamp = Date.Now
    End Sub
    ''' <summary>
    ''' Este comando se envia desde una lista (Set List, esta lista contienen los comandos solicitados por el usuario), desde la segunda posición hasta contener todos los comandos.
    ''' </summary>
    Private Sub send_Command_NEO240EN()
        ' Any error jumps to salir, which releases only the semaphores still marked as taken and
        ' then clears busy.
        On Error GoTo salir
        Static busy As Boolean
        Dim status_addr As UInt16
        Dim status_command_footprint As UInt64
        Dim semTaken As Boolean
        Dim semListTaken As Boolean

        semListTaken = False
        semTaken = False
        status_addr = 0
        status_command_footprint = 0
        ' Nothing is sent while a file transfer is running in either direction.
        If th.recieving Or th.sending Then Return

        ' This static flag stops a second caller from entering while a pass is running. Every exit
        ' path must clear it.
        If busy = True Then Return
        busy = True
        If NEO240EN_COMANDO.Busy Then
            ' After a send WaitUntilRetry is 40. When driven by Main, each pass sleeps 10 ms there
            ' and 10 ms here, so a reply has roughly 40 × 20 = 800 ms before the command is
            ' resent.
            If (NEO240EN_COMANDO.Denied = False) And (NEO240EN_COMANDO.WaitUntilRetry > 0) Then
                NEO240EN_COMANDO.WaitUntilRetry = NEO240EN_COMANDO.WaitUntilRetry - 1
                System.Threading.Thread.Sleep(10)   'para probar que esta instrucción no cause problemas con el CPU a 100% de utilizacion
                GoTo salir
            Else
                ' This branch runs when the reply wait has run out or the device denied the
                ' command. A denied command skips the wait entirely. Each pass here counts one
                ' resend, and after 10 attempts the command is dropped so the queue can move on.
                If NEO240EN_COMANDO.nIntentos < 10 Then
                    NEO240EN_COMANDO.nIntentos = NEO240EN_COMANDO.nIntentos + 1
                Else
                    NEO240EN_COMANDO.Busy = False
                    NEO240EN_COMANDO.Comando = Nothing
                    NEO240EN_COMANDO.nIntentos = 0
                    NEO240EN_COMANDO.Denied = False
                End If
            End If
            'el comando anterior NO ha sido reconocido, ignoramos y procedemos a enviar el siguiente
        End If
        ' Set commands have priority. A Get is sent only on a pass where no Set is in flight.
        If NEO240EN_COMANDO.Busy = False Then
            Semaforo_Lista_Set_NEO240EN.WaitOne()
            semListTaken = True
            If list_Set_Command_NEO240EN.Count > 0 Then
                NEO240EN_COMANDO.Busy = True
                NEO240EN_COMANDO.cid = NEO240EN_COMANDO.cid + 1
                NEO240EN_COMANDO.timestamp = Date.Now
                ReDim NEO240EN_COMANDO.Comando(list_Set_Command_NEO240EN(1).Length - 1)
                System.Buffer.BlockCopy(list_Set_Command_NEO240EN(1), 0, NEO240EN_COMANDO.Comando, 0, list_Set_Command_NEO240EN(1).Length)
                list_Set_Command_NEO240EN.Remove(1)
                NEO240EN_COMANDO.nIntentos = 1
                status_command_footprint = NEO240EN_COMANDO.Comando(2)
                status_command_footprint = status_command_footprint << 8
                status_command_footprint += NEO240EN_COMANDO.Comando(3)
                status_command_footprint = status_command_footprint << 8
                status_command_footprint += NEO240EN_COMANDO.Comando(5)
                ' The footprint packs command bytes 2 and 3 with checksum byte 5, so 0x01, 0x20
                ' and 0x7F give 0x01207F. If the same footprint comes up again within 2100 ms of
                ' the last send, a dummy command goes out instead. The dequeued command stays
                ' loaded with Busy set, so a later pass resends it through the retry path rather
                ' than taking the next one.
                If (NEO240EN_COMANDO.lastCmdFootprint = status_command_footprint) And ((Date.Now - NEO240EN_COMANDO.lastCmdTimestamp).TotalMilliseconds < 2100) Then
                    sendDummyCommand()
                    semListTaken = False    'This is just to avoid releasing the Semaphore.
                    NEO240EN_COMANDO.nIntentos = 0  'Keep retrying this command.
                    Semaforo_Lista_Set_NEO240EN.Release()
                    busy = False
                    Return  'Exit this subroutine now.
                Else
                    NEO240EN_COMANDO.lastCmdFootprint = status_command_footprint
                End If
            End If
            Semaforo_Lista_Set_NEO240EN.Release()
            semListTaken = False
        End If
        If NEO240EN_COMANDO.Busy Then
            ' Every Set that goes out disables the parameter updater and records the send time.
            NEO240EN_LAST_SET_COMMAND_SENT = Date.Now
            NEO240EN_ENABLE_PARAM_UPDATER = False
            If NEO240EN_Broadcast_Mode Then
                sckBroadcast.SendData(NEO240EN_COMANDO.Comando)
            Else
                sckUnicast.SendData(NEO240EN_COMANDO.Comando)
            End If
            NEO240EN_COMANDO.WaitUntilRetry = 40
            NEO240EN_COMANDO.lastCmdTimestamp = Date.Now
        Else
            Semaforo_Lista_Get_NEO240EN.WaitOne()
            semTaken = True
            If Not list_Get_Command_NEO240EN Is Nothing Then
                If list_Get_Command_NEO240EN.Count >= 1 Then
                    ' The head Get is sent but left in the list. It is removed only when
                    ' clear_NEO240EN_GET_COMMAND matches its reply, so it goes out again on each
                    ' free pass until then, and last_Get_Command_Retries counts those repeats.
                    status_addr = list_Get_Command_NEO240EN(1)(2) * 256 + list_Get_Command_NEO240EN(1)(3)
                    If NEO240EN_Broadcast_Mode Then
                        sckBroadcast.SendData(list_Get_Command_NEO240EN(1))
                    Else
                        sckUnicast.SendData(list_Get_Command_NEO240EN(1))
                    End If
                    last_Get_Command_Retries += 1
                End If
            End If
            Semaforo_Lista_Get_NEO240EN.Release()
            semTaken = False
        End If
salir:
        If semListTaken Then Semaforo_Lista_Set_NEO240EN.Release()
        If semTaken Then Semaforo_Lista_Get_NEO240EN.Release()
        busy = False
    End Sub
    Private Sub Main()
        Static busy As Boolean

        ' Only a ThreadAbortException ends the loop. Any other exception is swallowed so sending
        ' continues.
        Do Until busy
            Try
                Thread.Sleep(10)
                send_Command_NEO240EN()
            Catch th1 As ThreadAbortException
                busy = True
            Catch ex As Exception
            End Try
        Loop
    End Sub
    ''' <summary>
    ''' Frees the in-flight Set so the next pass dequeues a new one. cid and the footprint of the
    ''' last send are kept, so the 2100 ms check still applies.
    ''' </summary>
    Private Sub clear_NEO240EN_SET_COMMAND()
        On Error Resume Next
        NEO240EN_COMANDO.Comando = Nothing
        NEO240EN_COMANDO.Busy = False
        NEO240EN_COMANDO.Denied = False
        NEO240EN_COMANDO.nIntentos = 0
        NEO240EN_COMANDO.WaitUntilRetry = 0
    End Sub
    ''' <summary>
    ''' Este comando nos indica que el último comando enviado no pudo ser ejecutado.
    ''' </summary>
    Private Sub setErrorOn_NEO240EN_SET_COMMAND()
        ' A denied command skips the reply wait and goes straight to the resend count in
        ' send_Command_NEO240EN.
        NEO240EN_COMANDO.Denied = True
    End Sub
    Private Sub clear_NEO240EN_GET_COMMAND(ByVal cmd As UInt16)
        On Error GoTo ex1
        Dim temp_cmd As UInt16
        Dim snum As Byte()
        Dim i As Integer
        Dim semTaken As Boolean

        ReDim snum(1)
        semTaken = False
        Semaforo_Lista_Get_NEO240EN.WaitOne()
        semTaken = True
        If Not list_Get_Command_NEO240EN Is Nothing Then
            If list_Get_Command_NEO240EN.Count > 0 Then
                ' The loop walks backwards so that removing an entry does not shift the ones not
                ' yet checked. Every queued Get with this command number is removed, not just the
                ' first.
                For i = list_Get_Command_NEO240EN.Count To 1 Step -1
                    ' Bytes 2-3 hold the command big-endian. Reversing them suits BitConverter on
                    ' a little-endian host, so 0x12, 0x34 give 0x1234.
                    System.Array.Copy(list_Get_Command_NEO240EN(i), 2, snum, 0, 2)
                    System.Array.Reverse(snum)
                    temp_cmd = System.BitConverter.ToUInt16(snum, 0)
                    If temp_cmd = cmd Then
                        list_Get_Command_NEO240EN.Remove(i)
                        ' Removing the head means the command being repeated has been answered, so
                        ' its retry count restarts.
                        If i <= 1 Then  'se acaba de remover el primer comando en procesamiento...
                            last_Get_Command_Retries = 0
                        End If
                    End If
                Next
            End If
        End If
ex1:
        If semTaken Then Semaforo_Lista_Get_NEO240EN.Release()
    End Sub
    ''' <summary>
    ''' No se envian comandos GET repetidos. Si existe uno identico en la lista, éste no será procesado.
    ''' </summary>
    Private Sub add_Get_Command_NEO240EN(ByVal command() As Byte, Optional ByVal prio As Boolean = False)
        'Vefificamos que el comando no exista en la lista
        Dim found As Boolean
        On Error GoTo ex
        Dim i As UInt16
        Dim semTaken As Boolean

        semTaken = False
        If Not NEO240EN_CONECTADO Or Semaforo_Lista_Get_NEO240EN Is Nothing Then Return
        Semaforo_Lista_Get_NEO240EN.WaitOne()
        semTaken = True
        For i = 1 To list_Get_Command_NEO240EN.Count
            ' Only a byte-for-byte identical Get counts as a duplicate. A prio command goes to
            ' position 1, so it is the next Get sent.
            found = compare_Byte_Array(command, list_Get_Command_NEO240EN(i))
            If found Then Exit For
        Next
        If Not found Then
            If prio And list_Get_Command_NEO240EN.Count > 0 Then
                list_Get_Command_NEO240EN.Add(command, , 1)
            Else
                list_Get_Command_NEO240EN.Add(command)
            End If
        End If
ex:
        If semTaken Then Semaforo_Lista_Get_NEO240EN.Release()
        Return
    End Sub
    Private Sub add_Set_Command_NEO240EN(ByRef command() As Byte, Optional ByVal NComp As UInt16 = 0)
        ' Compares from the start of the payload and replaces older entries.
        add_Set_Command_NEO240EN(command, 0, NComp, False, True)
    End Sub
    ''' <summary>
    ''' Las ordenes SET se envían a una lista especial. Cada vez que se envía un comando SET, NO importando que canal/modulo se está cambiando, se recibe una respuesta con informacion de canales y modulos, por lo tanto, solo se debe añadir un solo comando SET a la Lista. SI los comandos SET son identicos, no se añade a la lista.
    ''' </summary>
    Private Sub add_Set_Command_NEO240EN(ByRef command() As Byte, ByVal CompareFrom As UInt16, ByVal NComp As UInt16, ByVal addAnyway As Boolean, Optional replaceOlder As Boolean = True)
        'Cada vez que se envia un comando se refresca TODO el estatus de TODOS los modulos y canales.
        'vefificamos que el comando no exista en la lista, si es el mismo comando pero el estatus es diferente,
        '... el comando se actualiza. Si no existe, se añade a la lista.
        'CompareFrom es el indice en base 0 en el comando que se aplica a ... La organización del comando
        'aqui NO se toma en cuenta, solo se requiere saber si el comando es el mismo en la posictión X.
        'NComp  es la cantidad de bytes que se comparan UNICAMENTE a partir de la posición indicada en CompareFrom
        'si NComp=0 se compara todo el comando, es decir, NO se toma en cuenta la posición CompareFrom.
        'si  NComp>0 se compara la posición CompareFrom hasta NComp  bytes posteriores
        On Error GoTo ex1
        Dim found As Boolean
        Dim replaced As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim semTaken As Boolean

        Const pos_of_cmd As Integer = 6
        semTaken = False
        found = False
        replaced = False
        If Not NEO240EN_CONECTADO Then Return
        ' Byte 4 is the RW byte of the frame. When it is 2, the data are marked as not on date,
        ' the ping count restarts and the updater timer is set to 5 ms.
        If command(4) = UDP_SET Then
            NEO240EN_DATA_ON_DATE = False
            NEO240EN_PING_COUNT_SINCE_LAST_SET_CMD = 0
            tmrParamUpdater.Interval = TIMER_PERIOD_FAST
        End If
        Semaforo_Lista_Set_NEO240EN.WaitOne()
        semTaken = True
        ' addAnyway skips all matching and always appends the command.
        If Not addAnyway Then
            ' The search runs from newest to oldest. If an identical command is already queued,
            ' the new one is not added.
            For j = list_Set_Command_NEO240EN.Count To 1 Step -1
                If found Then Exit For
                found = compare_Byte_Array(list_Set_Command_NEO240EN(j), command)
                If found Then Exit For
                '---------------------------------------------------------------------
                ' This "Continue" statement messes the algorithm to find the older similar command.
                If list_Set_Command_NEO240EN(j)(2) <> command(2) Then Continue For 'comparamos el comando
                ' Equal bytes 2-3 and equal length make the entry the same kind of command. With
                ' NComp = 0 that alone counts as a match.
                If list_Set_Command_NEO240EN(j)(3) <> command(3) Then Continue For 'comparamos el modulo/input
                If list_Set_Command_NEO240EN(j).Length <> command.Length Then Continue For 'comparamos el la longitud de los comandos
                found = True
                '---------------------------------------------------------------------
                If NComp > 0 Then
                    ' The payload starts at byte 6, after the 6-byte header. For example,
                    ' CompareFrom 1 with NComp 2 compares bytes 7 and 8.
                    For i = pos_of_cmd + CompareFrom To pos_of_cmd + CompareFrom + NComp - 1   'revisamos si los parametros adicionales son iguales
                        If command.Length <= i Then Exit For   'aqui nunca deberia entrar a esta codicion
                        If list_Set_Command_NEO240EN(j)(i) <> command(i) Then
                            found = False   'si algo no es identico ... el comando deberia ser considerado uno nuevo y anañirse a la lista
                            Exit For
                        End If
                    Next
                End If
                If found Then
                    ' With replaceOlder, every matching older entry is removed and the search goes
                    ' on, so the new command ends up once, at the end of the list. Without it, the
                    ' older entry stays and the new one is dropped.
                    If replaceOlder Then
                        list_Set_Command_NEO240EN.Remove(j)
                        found = False
                        replaced = True
                    Else
                        Exit For
                    End If
                End If
            Next
        End If
        If Not found Then
            list_Set_Command_NEO240EN.Add(command)
        End If
ex1:
        If semTaken Then Semaforo_Lista_Set_NEO240EN.Release()
    End Sub
    ''' <summary>
    ''' Frame layout: bytes 0-1 hold the payload length big-endian, 2-3 the command big-endian, 4 RW
    ''' and 5 the checksum, followed by the payload. The checksum is the sum of all other bytes mod
    ''' 256. For command 0x0102, RW 1 and payload {0x10}: 0+1+1+2+1+16 = 21, so the frame is 00 01
    ''' 01 02 01 15 10.
    ''' </summary>
    Private Function convert_Command_To_NEO240EN_Protocol(ByVal Command As UInt16, ByVal RW As Byte, ByVal Param() As Byte) As Byte()
        On Error Resume Next
        Dim Command_Completo(5) As Byte 'Todo comando siempre tiene esta estructura
        Dim Checksum As UInt64  'esto puede ser un poco grande. UInt32 es el limite para 4 bytes usados en cada comando.
        Dim Command_Byte() As Byte
        Dim Size_Byte() As Byte
        Dim i As Integer
        Dim Pc As sNEO240EN_Protocolo

        With Pc
            .Size = 0
            If Not Param Is Nothing Then .Size = .Size + Param.Length
            .Command = Command
            .RW = RW

            Command_Byte = System.BitConverter.GetBytes(Command)
            System.Array.Reverse(Command_Byte)
            Size_Byte = System.BitConverter.GetBytes(.Size)
            System.Array.Reverse(Size_Byte)

            Checksum = Size_Byte(0)
            Checksum = Checksum + Size_Byte(1)
            Checksum = Checksum + Command_Byte(0)
            Checksum = Checksum + Command_Byte(1)
            Checksum = Checksum + .RW
            If Not Param Is Nothing Then
                .Data = Param
                For i = 0 To Param.Length - 1
                    Checksum = Checksum + .Data(i)
                Next
            End If
            Checksum = Checksum Mod 256
            .CheckSum = Checksum
            Command_Completo(0) = Size_Byte(0)
            Command_Completo(1) = Size_Byte(1)
            Command_Completo(2) = Command_Byte(0)
            Command_Completo(3) = Command_Byte(1)
            Command_Completo(4) = .RW
            Command_Completo(5) = .CheckSum
            If Not Param Is Nothing Then
                Dim tmp() As Byte
                ReDim tmp(Command_Completo.Length + Param.Length - 1)
                System.Buffer.BlockCopy(Command_Completo, 0, tmp, 0, Command_Completo.Length)
                System.Buffer.BlockCopy(Param, 0, tmp, Command_Completo.Length, Param.Length)
                convert_Command_To_NEO240EN_Protocol = tmp
                tmp = Nothing
            Else
                convert_Command_To_NEO240EN_Protocol = Command_Completo
            End If
        End With
        Erase Command_Completo
        Pc = Nothing
        Command_Byte = Nothing
        Size_Byte = Nothing
    End Function
    Private Function check_NEO240EN_CheckSum(ByVal Command() As Byte) As Boolean
        On Error Resume Next
        Dim RX_Checksum As Byte = Command(5)
        ' This SIZE variable gets the VALUE of the command[0] and [1] elements.
        Dim SIZE As UInt16 = Command(0) * 256.0 + Command(1)
        Dim i As UInt16
        Dim Calc_checksum As Int64 = 0

        Calc_checksum = Command(0)
        Calc_checksum = Calc_checksum + Command(1)
        Calc_checksum = Calc_checksum + Command(2)
        Calc_checksum = Calc_checksum + Command(3)
        Calc_checksum = Calc_checksum + Command(4)
        Calc_checksum = Calc_checksum + Command(6)
        Calc_checksum = Calc_checksum + Command(7)
        If SIZE <> 0 Then
            For i = 0 To SIZE - 1
                Calc_checksum = Calc_checksum + Command(NEO240EN_COMMAND_HEADER_SIZE + i)
            Next
        End If
        If (Calc_checksum Mod 256) = RX_Checksum Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' localGain is the part of an output's gain not supplied by its zone. For example, gain -6 in
    ''' a zone with gain -10 gives localGain 4. Zone 0, zones not on date, or a zone number past the
    ''' list all give zoneGain 0, so localGain equals gain.
    ''' </summary>
    Private Sub refreshOutputZonesRelativeVolumes(Optional offline As Boolean = False)
        'Para salidas ZM. Este método trata de replicar el NEO_CC real. El problema es que el ZM pudiera no tener
        'los parámetros de ganancias en los zones aún (obtenidos desde el dispositivo). Por esta razón, se implementó
        'el método syncNEO_ZM_ZonesWithNEOAssignment() de la clase NEO240EN_SIGNALING

        If ConnectedFromSime Then Return
        Dim outCounter As Integer
        Dim zoneGainValue As SByte

        If offline Then
            If neo_off.zm.outputs Is Nothing Then Return
            For outCounter = 0 To neo_off.zm.outputs.Length - 1
                With neo_off.zm.outputs(outCounter)
                    If (.zone = 0) Or (Not CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_ZONES)) Then      'Local channel.
                        zoneGainValue = 0
                    ElseIf neo_off.zm.zones Is Nothing Then
                        zoneGainValue = 0
                    ElseIf neo_off.zm.zones.Length < .zone Then
                        zoneGainValue = 0
                    Else
                        ' Zone numbers are 1-based.
                        zoneGainValue = neo_off.zm.zones(.zone - 1).gain
                    End If
                    .zoneGain = zoneGainValue
                    .localGain = .gain - zoneGainValue
                End With
            Next
        Else
            If Not Me.GetParameterSyncEnable(NEO_DATA_VERSIONS.ZM_OUTPUTS) Then Return
            If neo.zm.outputs Is Nothing Then Return
            For outCounter = 0 To neo.zm.outputs.Length - 1
                With neo.zm.outputs(outCounter)
                    If (.zone = 0) Or (Not CheckParamIsOnDate(NEO_DATA_VERSIONS.ZM_ZONES)) Then      'Local channel.
                        zoneGainValue = 0
                    ElseIf neo.zm.zones Is Nothing Then
                        zoneGainValue = 0
                    ElseIf neo.zm.zones.Length < .zone Then
                        zoneGainValue = 0
                    Else
                        zoneGainValue = neo.zm.zones(.zone - 1).gain
                    End If
                    .zoneGain = zoneGainValue
                    .localGain = .gain - zoneGainValue
                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' Keeps the first run of ASCII letters and digits, skipping anything before it and stopping at
    ''' the next other character. " AB12-x" gives "AB12". A string with none of these characters
    ''' gives an empty string.
    ''' </summary>
    Private Function fCleanNeoModelString(ByVal str As String) As String
        Dim result As String

        If str Is Nothing Then Return Nothing
        result = String.Empty
        For Each c As Char In str
            If Asc(c) >= 65 And Asc(c) <= 90 Then
                result &= c
            ElseIf Asc(c) >= 97 And Asc(c) <= 122 Then
                result &= c
            ElseIf Asc(c) >= 48 And Asc(c) <= 57 Then
                result &= c
            Else
                If result.Length > 0 Then Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Keeps digits only, so "SN 0042/7" gives "0042".
    ''' </summary>
    Private Function fCleanNeoSerialString(ByVal str As String) As String
        Dim result As String

        If str Is Nothing Then Return Nothing
        result = String.Empty
        For Each c As Char In str
            If Asc(c) >= 48 And Asc(c) <= 57 Then
                result &= c
            Else
                If result.Length > 0 Then Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Works like fCleanNeoModelString but also keeps spaces, so leading and inner spaces stay in
    ''' the result.
    ''' </summary>
    Private Function fCleanNeoSOVerString(ByVal str As String) As String
        Dim result As String

        If str Is Nothing Then Return Nothing
        result = String.Empty
        For Each c As Char In str
            If Asc(c) >= 65 And Asc(c) <= 90 Then
                result &= c
            ElseIf Asc(c) >= 97 And Asc(c) <= 122 Then
                result &= c
            ElseIf Asc(c) = 32 Then
                result &= c
            ElseIf Asc(c) >= 48 And Asc(c) <= 57 Then
                result &= c
            Else
                If result.Length > 0 Then Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Also keeps spaces and dots, so "1.2.3 b;x" gives "1.2.3 b".
    ''' </summary>
    Private Function fCleanNeoAPVerString(ByVal str As String) As String
        Dim result As String

        If str Is Nothing Then Return Nothing
        result = String.Empty
        For Each c As Char In str
            If Asc(c) >= 65 And Asc(c) <= 90 Then
                result &= c
            ElseIf Asc(c) >= 97 And Asc(c) <= 122 Then
                result &= c
            ElseIf Asc(c) = 32 Or Asc(c) = 46 Then
                result &= c
            ElseIf Asc(c) >= 48 And Asc(c) <= 57 Then
                result &= c
            Else
                If result.Length > 0 Then Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' The file is judged only by its 16-byte header and its length. Any error returns False.
    ''' </summary>
    Private Function fCheckValidFlexnetConfiguration(ByVal filename As String) As Boolean
        On Error GoTo ex
        Dim fio As IO.FileInfo
        Dim data() As Byte
        Dim magic_number, magic_number2, version, fxlen, minFileLen As UInt32
        Dim i As UInt32

        '#define		FXCONFIG_MAGIC							0x12345678				/* Magic number to be found at the beginning and end of all the config blocks */
        '#define		FXCONFIG_CONFIG_BLOCK_VERSION			0x00				/* This number is incremented each time the interpretation of the byte array changes */
        ' //File layout:
        ' // UInt32 "FXCONFIG_MAGIC" 4
        ' // UInt32 "Version" 4
        ' // UInt32 "Number of peripherals" 4
        ' // UInt32 "Magic number (FXCONFIG_MAGIC)" 4
        ' //For each peripheral:
        ' // 1 Byte CHANGED
        ' // 32 Bytes labels
        ' // 200 Bytes control_information
        ' // 1 Byte sub_command
        ' //	Repeat these blocks for various source types
        ' // UInt16 "number of sources" 2
        ' //	Repeat for number of sources
        ' //		32 Byte type
        ' //	Everything else happens here...
        ' //UInt32 "CRC32" - for the array
        ' //At a later date if we want to change what data structure we save to file we just increase the Version number.

        If filename Is Nothing Then Return False
        If IO.File.Exists(filename) = False Then Return False
        fio = New IO.FileInfo(filename)
        If fio.Length < 16 Then Return False
        data = IO.File.ReadAllBytes(filename)
        ' The four header words are big-endian and are reversed in place for BitConverter.
        For i = 0 To 15 Step 4
            Array.Reverse(data, i, 4)
        Next
        i = 0
        magic_number = System.BitConverter.ToUInt32(data, i)
        i += 4
        version = System.BitConverter.ToUInt32(data, i)
        i += 4
        fxlen = System.BitConverter.ToUInt32(data, i)
        i += 4
        magic_number2 = System.BitConverter.ToUInt32(data, i)
        i += 4
        ' Each peripheral block is 1 + 32 + 200 + 1 = 234 bytes, so three peripherals need at
        ' least 16 + 702 = 718 bytes.
        minFileLen = 16 + fxlen * 234
        If magic_number <> &H12345678 Then Return False
        If magic_number2 <> &H12345678 Then Return False
        ' Only versions 0 and 1 are accepted.
        If version > 1 Then Return False
        If fio.Length < minFileLen Then Return False
        Erase data
        fio = Nothing
        Return True
ex:
        Return False
    End Function
    ''' <summary>
    ''' When offline, every link is cleared. When online but not connected, the mapping is left as
    ''' it was.
    ''' </summary>
    Private Sub UpdateCobranetSourcesMapping()
        On Error Resume Next
        Dim bundle As Integer
        Dim channel As Integer
        Dim bundle_pos_in_slot As Integer
        Dim i As Integer

        If Not Me.Online Then
            If neo_off.zm.sources_cn Is Nothing Then Return
            For i = 0 To neo_off.zm.sources_cn.Length - 1
                neo_off.zm.sources_cn(i).linked = 0
                neo_off.zm.sources_cn(i).cm2_ch = 0
            Next
            Return
        End If
        If Not Me.Connected Then Return
        If neo.zm.sources_cn Is Nothing Then Return
        If neo.cm2.inSlot Is Nothing Then Return
        For i = 0 To neo.zm.sources_cn.Length - 1
            bundle = neo.zm.sources_cn(i).cn_bundle
            channel = neo.zm.sources_cn(i).cn_channel
            neo.zm.sources_cn(i).linked = 0
            neo.zm.sources_cn(i).cm2_ch = 0
            ' Bundle 0, or a channel outside 1-8, leaves the source unlinked. Channels index
            ' submap from 0.
            If bundle = 0 Or channel = 0 Or channel > COBRANET_BUNDLE_CH_MAX_VALUE Then Continue For
            For bundle_pos_in_slot = 0 To neo.cm2.inSlot.Length - 1
                ' Only the first slot carrying the bundle is checked. A zero submap entry there
                ' leaves the source unlinked even if a later slot has the same bundle.
                If neo.cm2.inSlot(bundle_pos_in_slot).bundle_addr = bundle Then
                    If neo.cm2.inSlot(bundle_pos_in_slot).submap(channel - 1) Then
                        neo.zm.sources_cn(i).linked = True
                        neo.zm.sources_cn(i).cm2_ch = neo.cm2.inSlot(bundle_pos_in_slot).submap(channel - 1)
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next
        Next
    End Sub
#End Region

End Class
