' STAND-IN: plays a NEO 2x40 device for the MELDAREL.Device driver to run against. It is not the
' device's firmware: a master NEO8120 (8 outputs) on ETX firmware 1.25 that listens on a UDP port of
' 127.0.0.1 and answers the driver's frames from its own state (zones, sources, outputs, CobraNet
' sources, data versions, files, clock, system and zone states), in the layouts the driver parses.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class NeoDevice
    Implements IDisposable

    ' Data version slots, in the order of the driver's NEO_DATA_VERSIONS.
    Public Const NEO_DEVICE_INFO As Integer = 18
    Public Const ZM_ZONES As Integer = 20
    Public Const ZM_SOURCES As Integer = 30
    Public Const ZM_OUTPUTS As Integer = 31
    Public Const SYSTEM_FLAGS As Integer = 34
    Public Const SOURCES_CN As Integer = 37
    Public Const ZM_EXTRA_INFO As Integer = 38
    Private Const VERSION_SLOTS As Integer = 44
    Private Const FILE_FRAME_SIZE As Integer = 1024
    Private Const EXTRA_INFO_FILE As String = "zminfo.txt"

    Public Class Zone
        Public Gain As SByte = -20
        Public Source As Byte = 1
        Public Mute As Boolean
        Public Fault As Boolean
        Public Disarmed As Boolean
    End Class

    Public Class Source
        Public Gain As SByte
        Public Mute As Boolean
    End Class

    Public Class Output
        Public Gain As SByte = -30
        Public Mute As Boolean
        Public Zone As UShort
    End Class

    Public ReadOnly Zones As New List(Of Zone)
    Public ReadOnly Sources As New List(Of Source)
    Public ReadOnly CnSources As New List(Of Source)
    Public ReadOnly Outputs As New List(Of Output)
    Public ReadOnly Versions(VERSION_SLOTS - 1) As Byte
    ''' <summary>Files on the device's SD card, by name.</summary>
    Public ReadOnly Files As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Public InstallationVersion As UInteger = 7
    Public Emergency As Boolean
    Public AcsiMode As Boolean
    Public PingCount As Integer
    ''' <summary>Start ids of the zones status requests received.</summary>
    Public ReadOnly ZoneReads As New List(Of Integer)
    Public AmpTemperature As Single = 41.5F
    Public LoadOhms As Single = 100

    Private ReadOnly supervision As Timer
    Private lastPeer As IPEndPoint

    Private ReadOnly socket As UdpClient
    Private clockOffset As TimeSpan
    ' File being received from the driver, and file being sent to it.
    Private inName As String
    Private inFrames As Integer
    Private inNext As Integer
    Private inData As MemoryStream
    Private outData As Byte()
    Private outFrames As Integer

    ''' <summary>Listens on 127.0.0.1 at port, or at a free port when port is 0.</summary>
    Public Sub New(port As Integer)
        For z As Integer = 1 To 4
            Zones.Add(New Zone With {.Source = CByte(z)})
        Next
        For s As Integer = 1 To 8
            Sources.Add(New Source)
        Next
        For o As Integer = 1 To 8
            Outputs.Add(New Output With {.Zone = CUShort((o + 1) \ 2)})
        Next
        CnSources.Add(New Source)
        CnSources.Add(New Source)
        For i As Integer = 0 To VERSION_SLOTS - 1
            Versions(i) = 1
        Next
        socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
        t.Start()
        supervision = New Timer(AddressOf SendSupervision, Nothing, 1000, 1000)
    End Sub

    ''' <summary>
    ''' Changes the system or zone states (emergency, ACSI mode, zone faults and disarms) and moves
    ''' the versions of the groups that report them.
    ''' </summary>
    Public Sub Change(apply As Action)
        SyncLock Me
            apply()
            Bump(SYSTEM_FLAGS) : Bump(ZM_ZONES) : Bump(ZM_OUTPUTS)
        End SyncLock
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(socket.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Clock As DateTime
        Get
            Return DateTime.Now + clockOffset
        End Get
    End Property

    Public Sub Bump(slot As Integer)
        Versions(slot) = CByte(If(Versions(slot) = 255, 1, Versions(slot) + 1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        supervision.Dispose()
        socket.Close()
    End Sub

    Private Sub ReceiveLoop()
        Dim remote As New IPEndPoint(IPAddress.Any, 0)
        Do
            Dim frame As Byte()
            Try
                frame = socket.Receive(remote)
            Catch ex As SocketException
                Continue Do
            Catch
                Exit Do
            End Try
            If frame.Length < 6 Then Continue Do
            Dim size As Integer = frame(0) * 256 + frame(1)
            If frame.Length <> size + 6 Then Continue Do
            Dim sum As Integer = 0
            For i As Integer = 0 To frame.Length - 1
                If i <> 5 Then sum += frame(i)
            Next
            If sum Mod 256 <> frame(5) Then Continue Do
            Dim payload(size - 1) As Byte
            Array.Copy(frame, 6, payload, 0, size)
            SyncLock Me
                Handle(frame(2) * 256 + frame(3), frame(4), payload, remote)
            End SyncLock
        Loop
    End Sub

    ''' <summary>Reply frame: size, command, RW, checksum, two bytes (OK on Set replies), payload.</summary>
    Private Sub Send(peer As IPEndPoint, cmd As Integer, rw As Byte, payload As Byte(), Optional b6 As Byte = 0, Optional b7 As Byte = 0)
        If payload Is Nothing Then payload = New Byte() {}
        Dim f(payload.Length + 7) As Byte
        f(0) = CByte(payload.Length >> 8) : f(1) = CByte(payload.Length And 255)
        f(2) = CByte(cmd >> 8) : f(3) = CByte(cmd And 255)
        f(4) = rw : f(6) = b6 : f(7) = b7
        Array.Copy(payload, 0, f, 8, payload.Length)
        Dim sum As Integer = 0
        For i As Integer = 0 To f.Length - 1
            If i <> 5 Then sum += f(i)
        Next
        f(5) = CByte(sum Mod 256)
        socket.Send(f, f.Length, peer)
    End Sub

    Private Sub Handle(cmd As Integer, rw As Byte, p As Byte(), peer As IPEndPoint)
        Select Case rw
            Case 1
                lastPeer = peer
                Dim reply As Byte() = GetReply(cmd, p)
                If reply IsNot Nothing Then Send(peer, cmd, 1, reply)
            Case 2
                Dim ok As Boolean = ApplySet(cmd, p)
                Send(peer, cmd, 2, Nothing, AscW(If(ok, "O"c, "N"c)), AscW(If(ok, "K"c, "O"c)))
            Case 3
                FileCommand(cmd, p, peer)
        End Select
    End Sub

    Private Shared Function BE(p As Byte(), i As Integer) As Integer
        Return p(i) * 256 + p(i + 1)
    End Function

    Private Shared Sub PutBE(b As List(Of Byte), v As Integer)
        b.Add(CByte((v >> 8) And 255)) : b.Add(CByte(v And 255))
    End Sub

    Private Shared Function Text16(s As String) As Byte()
        Dim f(15) As Byte
        Encoding.ASCII.GetBytes(s, 0, s.Length, f, 0)
        Return f
    End Function

    Private Function ZoneFlags(z As Zone) As Integer
        Return If(z.Mute, 1, 0) Or If(z.Fault, 16, 0) Or If(Emergency, 32, 0) Or If(z.Disarmed, 4096, 0)
    End Function

    Private Shared Sub PutFloat(b As List(Of Byte), v As Single)
        b.AddRange(BitConverter.GetBytes(v).Reverse())
    End Sub

    ''' <summary>Meter level: -100 when muted, else the gain.</summary>
    Private Shared Function Level(gain As SByte, muted As Boolean) As SByte
        Return If(muted, CSByte(-100), gain)
    End Function

    Private Function OutputLevel(o As Output) As SByte
        Return Level(o.Gain, o.Mute Or Zones(o.Zone - 1).Mute)
    End Function

    ''' <summary>
    ''' Amplifier supervision (20026), sent on its own every second to the driver that asked
    ''' last: 2 amplifiers (temperature, ready A, ready B, overload), then for each output its
    ''' voltage on a 100 V line at its level, current, load, DSP and amplifier level and gain,
    ''' the same again as means, and status flags (1: fault) with accuracy.
    ''' </summary>
    Private Sub SendSupervision(state As Object)
        SyncLock Me
            If lastPeer Is Nothing Then Return
            Dim b As New List(Of Byte)
            For a As Integer = 0 To 1
                PutFloat(b, AmpTemperature) : PutFloat(b, 1) : PutFloat(b, 1) : PutFloat(b, 0)
            Next
            For pass As Integer = 1 To 2
                For Each o In Outputs
                    Dim lvl As SByte = OutputLevel(o)
                    Dim volts As Single = If(lvl = -100, 0, CSng(100 * 10 ^ (lvl / 20)))
                    PutFloat(b, volts) : PutFloat(b, volts / LoadOhms) : PutFloat(b, LoadOhms)
                    PutFloat(b, lvl) : PutFloat(b, lvl) : PutFloat(b, o.Gain)
                Next
            Next
            For Each o In Outputs
                PutBE(b, If(Zones(o.Zone - 1).Fault, 1, 0)) : PutFloat(b, 1)
            Next
            Try
                Send(lastPeer, 20026, 1, b.ToArray())
            Catch ex As ObjectDisposedException
            End Try
        End SyncLock
    End Sub

    Private Function GetReply(cmd As Integer, p As Byte()) As Byte()
        Dim b As New List(Of Byte)
        Select Case cmd
            Case 20001, 20046 ' ping: one version byte per data group
                PingCount += 1
                Return CType(Versions.Clone(), Byte())
            Case 20012 ' device info, in the layout of procesa_Neo_Device_Info
                b.Add(Versions(NEO_DEVICE_INFO)) : b.Add(9) : b.Add(1) : b.Add(CByte(Outputs.Count)) : b.Add(128)
                b.AddRange(BitConverter.GetBytes(InstallationVersion).Reverse())
                b.AddRange(IPAddress.Loopback.GetAddressBytes())
                For Each s In {"NEO8120", "00012345", "SO 1.0", "V01.25.01.03", "v3.0.1"}
                    b.AddRange(Text16(s))
                Next
            Case 20033 ' system flags
                b.Add(Versions(SYSTEM_FLAGS))
                Dim flags As Integer = If(Emergency, 1, 0) Or If(Zones.Exists(Function(z) z.Fault), 2, 0) Or
                    If(Zones.Exists(Function(z) z.Disarmed), 4, 0) Or If(AcsiMode, 8192, 0)
                PutBE(b, flags)
            Case 20054, 20016 ' zones status from the start id
                b.Add(Versions(ZM_ZONES)) : PutBE(b, Zones.Count)
                ZoneReads.Add(BE(p, 0))
                For zoneId As Integer = Math.Max(1, BE(p, 0)) To Zones.Count
                    Dim id As Integer = zoneId, z = Zones(id - 1)
                    PutBE(b, id) : b.Add(CByte(&H9B)) ' VA gain -101: disabled
                    b.Add(CByte(Outputs.FindAll(Function(o) o.Zone = id).Count))
                    b.Add(CByte(z.Gain And 255)) : PutBE(b, ZoneFlags(z))
                    b.Add(z.Source) : b.Add(0) : b.Add(0) : b.Add(If(z.Mute, CByte(0), z.Source)) : b.Add(0)
                    ' The record carries the zone's name, which the driver takes from the extra-info file.
                    Dim name As Byte() = Encoding.ASCII.GetBytes("Zone " & id)
                    b.Add(CByte(name.Length)) : b.Add(0) : b.AddRange(name)
                Next
            Case 20028 ' sources status from the start id
                b.Add(Versions(ZM_SOURCES)) : b.Add(CByte(Sources.Count))
                For id As Integer = Math.Max(1, CInt(p(0))) To Sources.Count
                    b.Add(CByte(id)) : b.Add(CByte(Sources(id - 1).Gain And 255)) : b.Add(If(Sources(id - 1).Mute, CByte(1), CByte(0)))
                    b.Add(0) : b.Add(CByte(&H9B)) : b.Add(0) : b.Add(0)
                Next
            Case 20038 ' CobraNet sources, ids from 9
                b.Add(Versions(SOURCES_CN)) : b.Add(CByte(CnSources.Count))
                For i As Integer = 0 To CnSources.Count - 1
                    b.Add(CByte(9 + i)) : b.Add(CByte(CnSources(i).Gain And 255)) : b.Add(If(CnSources(i).Mute, CByte(1), CByte(0)))
                    b.Add(0) : b.Add(CByte(&H9B)) : PutBE(b, 1) : b.Add(CByte(i + 1)) : b.Add(0)
                Next
            Case 20029 ' outputs status from the start id
                b.Add(Versions(ZM_OUTPUTS)) : PutBE(b, Outputs.Count)
                For id As Integer = Math.Max(1, BE(p, 0)) To Outputs.Count
                    Dim o = Outputs(id - 1)
                    PutBE(b, id) : b.Add(CByte(o.Gain And 255)) : PutBE(b, If(o.Mute, 1, 0)) : PutBE(b, 0) : PutBE(b, o.Zone)
                    b.Add(Zones(o.Zone - 1).Source) : b.Add(0) : b.Add(If(Zones(o.Zone - 1).Fault, CByte(16), CByte(0)))
                    b.Add(0) : b.Add(0) : b.Add(0)
                Next
            Case 20002 ' local meters: peak, RMS and peak B of the 8 inputs, then the rest at 0
                For Each s In Sources
                    For k As Integer = 1 To 3
                        PutFloat(b, Level(s.Gain, s.Mute))
                    Next
                Next
                b.AddRange(New Byte(452 - b.Count - 1) {})
            Case 20044 ' zone manager meters: sources, then outputs
                PutBE(b, Sources.Count)
                For Each s In Sources
                    b.Add(CByte(Level(s.Gain, s.Mute) And 255))
                Next
                PutBE(b, Outputs.Count)
                For Each o In Outputs
                    b.Add(CByte(OutputLevel(o) And 255))
                Next
            Case 20041 ' clock: year - 2000, month, day, hour, minute, second
                Dim t = Clock
                b.AddRange({CByte(t.Year - 2000), CByte(t.Month), CByte(t.Day), CByte(t.Hour), CByte(t.Minute), CByte(t.Second)})
            Case Else
                Return Nothing
        End Select
        Return b.ToArray()
    End Function

    ''' <summary>Zone ids addressed by a zone field: 0 is every zone.</summary>
    Private Function ZoneRange(id As Integer) As IEnumerable(Of Integer)
        If id = 0 Then Return Enumerable.Range(1, Zones.Count)
        Return {id}
    End Function

    Private Sub SetZoneGain(id As Integer, gain As SByte)
        For Each z In ZoneRange(id)
            Dim delta As Integer = gain - Zones(z - 1).Gain
            Zones(z - 1).Gain = gain
            For Each o In Outputs.FindAll(Function(x) x.Zone = z)
                o.Gain = CSByte(o.Gain + delta)
            Next
        Next
    End Sub

    Private Sub SetZoneSource(id As Integer, source As Byte)
        For Each z In ZoneRange(id)
            Zones(z - 1).Source = source
        Next
    End Sub

    Private Function SourceById(channel As Integer) As Source
        If channel >= 1 And channel <= Sources.Count Then Return Sources(channel - 1)
        If channel >= 9 And channel < 9 + CnSources.Count Then Return CnSources(channel - 9)
        Return Nothing
    End Function

    ''' <summary>Carries out a Set command on the state. False refuses it.</summary>
    Private Function ApplySet(cmd As Integer, p As Byte()) As Boolean
        Dim count As Integer
        Select Case cmd
            Case 30043 ' zone volume: zone, gain; or flag, count, ids, gains
                If p.Length = 3 Then
                    SetZoneGain(BE(p, 0), CSByte(If(p(2) > 127, p(2) - 256, p(2))))
                Else
                    count = BE(p, 1)
                    For i As Integer = 0 To count - 1
                        Dim g As Byte = p(3 + 2 * count + i)
                        SetZoneGain(BE(p, 3 + 2 * i), CSByte(If(g > 127, g - 256, g)))
                    Next
                End If
                Bump(ZM_ZONES) : Bump(ZM_OUTPUTS)
            Case 30044 ' zone route: zone, source; or count, ids, sources
                If p.Length = 3 Then
                    SetZoneSource(BE(p, 0), p(2))
                Else
                    count = BE(p, 0)
                    For i As Integer = 0 To count - 1
                        SetZoneSource(BE(p, 2 + 2 * i), p(2 + 2 * count + i))
                    Next
                End If
                Bump(ZM_ZONES) : Bump(ZM_OUTPUTS)
            Case 30045 ' zone mute: zone, mute
                For Each z In ZoneRange(BE(p, 0))
                    Zones(z - 1).Mute = p(2) <> 0
                Next
                Bump(ZM_ZONES)
            Case 30118, 30119 ' source volume or mute: channel, value
                Dim s = SourceById(p(0))
                If s Is Nothing Then Return False
                If cmd = 30118 Then s.Gain = CSByte(If(p(1) > 127, p(1) - 256, p(1))) Else s.Mute = p(1) <> 0
                Bump(If(p(0) >= 9, SOURCES_CN, ZM_SOURCES))
            Case 30025 ' clock: year - 2000, month, day, hour, minute, second
                clockOffset = New DateTime(2000 + p(0), p(1), p(2), p(3), p(4), p(5)) - DateTime.Now
            Case 30149 ' extra-info init: the driver reads the extra info again
                Bump(ZM_EXTRA_INFO)
            Case 30175 ' import a received extra-info file as the current one
                Dim name As String = Encoding.ASCII.GetString(p).TrimEnd(ChrW(0))
                If Not Files.ContainsKey(name) Then Return False
                Files(EXTRA_INFO_FILE) = Files(name)
                Files.Remove(name)
                Bump(ZM_EXTRA_INFO)
            Case 39999 ' the driver's dummy command
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' UDP file transfer, the device's side: 40000 read and 40001 write requests, 40002 data
    ''' frames, 40003 acknowledgements, 40004 negative ones, 40005 abort and 40009 delete.
    ''' </summary>
    Private Sub FileCommand(cmd As Integer, p As Byte(), peer As IPEndPoint)
        Select Case cmd
            Case 40000 ' read: target, name, 0
                Dim name As String = Encoding.ASCII.GetString(p, 1, p.Length - 1).TrimEnd(ChrW(0))
                If Not Files.TryGetValue(name, outData) Then
                    Send(peer, 40008, 3, {CByte(&HFA)}) ' -6: the file does not exist
                    Return
                End If
                outFrames = (outData.Length + FILE_FRAME_SIZE - 1) \ FILE_FRAME_SIZE
                SendFrame(peer, 1)
            Case 40003, 40004 ' the driver acknowledged a frame, or asks for one again
                Dim n As Integer = BitConverter.ToUInt16(p, 0)
                If outData Is Nothing Then Return
                If cmd = 40003 Then n += 1
                If n > outFrames Then outData = Nothing Else SendFrame(peer, n)
            Case 40001 ' write: target, frame count, size, name, 0
                Dim name As String = Encoding.ASCII.GetString(p, 7, p.Length - 7).TrimEnd(ChrW(0))
                If inData Is Nothing OrElse name <> inName Then
                    inName = name
                    inFrames = BitConverter.ToUInt16(p, 1)
                    inNext = 1
                    inData = New MemoryStream()
                End If
                Send(peer, 40007, 3, Nothing)
            Case 40002 ' data: frame number, frame count, bytes
                If inData Is Nothing Then Return
                Dim n As Integer = BitConverter.ToUInt16(p, 0)
                If n = inNext Then
                    inData.Write(p, 4, p.Length - 4)
                    inNext += 1
                End If
                If n < inNext Then Send(peer, 40003, 3, {CByte(n >> 8), CByte(n And 255)})
                If inNext > inFrames Then
                    Files(inName) = inData.ToArray()
                    inData = Nothing
                End If
            Case 40005
                inData = Nothing
                outData = Nothing
            Case 40009 ' delete: target, name, 0
                Files.Remove(Encoding.ASCII.GetString(p, 1, p.Length - 1).TrimEnd(ChrW(0)))
        End Select
    End Sub

    Private Sub SendFrame(peer As IPEndPoint, n As Integer)
        Dim start As Integer = (n - 1) * FILE_FRAME_SIZE
        Dim len As Integer = Math.Min(FILE_FRAME_SIZE, outData.Length - start)
        Dim b As New List(Of Byte)
        PutBE(b, n) : PutBE(b, outFrames)
        b.AddRange(outData.Skip(start).Take(len))
        Send(peer, 40002, 3, b.ToArray())
    End Sub
End Class
