' STAND-IN console host for the NEO 2x40 stand-in device (NeoDevice.vb).
Module Program
    ''' <summary>
    ''' NeoDevice PORT: plays the device on 127.0.0.1:PORT until "quit" or the end of input.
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
                End If
            Loop
        End Using
    End Sub
End Module
