' STAND-IN: a small working replacement for the maker's MELDAREL.Tools socket wrappers (UDP and
' UDPBroadcast), which are not available here. Only the members the driver calls, over real UDP.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>UDP socket to one remote address and port; each datagram received raises DataArrival.</summary>
Public Class UDP
    Public Event DataArrival(bytesTotal As UShort)
    Private ReadOnly client As UdpClient
    Private pending As Byte()

    Public Sub New(address As String, port As Integer)
        client = New UdpClient(0)
        client.Connect(address, port)
        Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub ReceiveLoop()
        Dim remote As New IPEndPoint(IPAddress.Any, 0)
        Do
            Try
                pending = client.Receive(remote)
            Catch ex As SocketException
                Continue Do ' ICMP port unreachable: keep listening
            Catch
                Exit Do ' closed
            End Try
            RaiseEvent DataArrival(CUShort(pending.Length))
        Loop
    End Sub

    ''' <summary>Copies the datagram that raised DataArrival into the caller-sized array.</summary>
    Public Sub GetData(ByRef data As Byte())
        Array.Copy(pending, data, Math.Min(pending.Length, data.Length))
    End Sub

    Public Sub SendData(data As Byte())
        client.Send(data, data.Length)
    End Sub

    Public Sub Close()
        client.Close()
    End Sub
End Class

''' <summary>UDP socket that sends to an address (a broadcast address allowed) and port.</summary>
Public Class UDPBroadcast
    Public Event DataArrival(IP As String, bytesTotal As UShort)
    Private ReadOnly client As UdpClient
    Private ReadOnly target As IPEndPoint

    Public Sub New(address As String, port As Integer)
        client = New UdpClient(0) With {.EnableBroadcast = True}
        target = New IPEndPoint(IPAddress.Parse(address), port)
        Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub ReceiveLoop()
        Dim remote As New IPEndPoint(IPAddress.Any, 0)
        Do
            Try
                Dim data = client.Receive(remote)
                RaiseEvent DataArrival(remote.Address.ToString(), CUShort(data.Length))
            Catch ex As SocketException
                Continue Do
            Catch
                Exit Do
            End Try
        Loop
    End Sub

    Public Sub SendData(data As Byte())
        client.Send(data, data.Length, target)
    End Sub

    Public Sub Close()
        client.Close()
    End Sub
End Class
