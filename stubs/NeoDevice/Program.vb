' STAND-IN console host for the NEO 2x40 stand-in device (NeoDevice.vb).
Module Program
    ''' <summary>
    ''' NeoDevice PORT: plays the device on 127.0.0.1:PORT until "quit" or the end of input. On its
    ''' console: "emg on|off", "acsi on|off", "fault ZONE on|off", "disarm ZONE on|off".
    ''' </summary>
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 0)
        Using device As New NeoDevice(port)
            Console.WriteLine("NEO 2x40 stand-in listening on 127.0.0.1:" & device.Port)
            Do
                Dim line As String = Console.ReadLine()
                If line Is Nothing Then
                    Threading.Thread.Sleep(Threading.Timeout.Infinite)
                ElseIf line.Trim() = "quit" Then
                    Exit Do
                Else
                    Command(device, line.Trim().Split(" "c))
                End If
            Loop
        End Using
    End Sub

    Private Sub Command(device As NeoDevice, w As String())
        Dim turnOn As Boolean = w(w.Length - 1) = "on"
        Select Case w(0)
            Case "emg" : device.Change(Sub() device.Emergency = turnOn)
            Case "acsi" : device.Change(Sub() device.AcsiMode = turnOn)
            Case "fault" : device.Change(Sub() device.Zones(Integer.Parse(w(1)) - 1).Fault = turnOn)
            Case "disarm" : device.Change(Sub() device.Zones(Integer.Parse(w(1)) - 1).Disarmed = turnOn)
            Case Else : Console.WriteLine("unknown command")
                Return
        End Select
        Console.WriteLine("ok")
    End Sub
End Module
