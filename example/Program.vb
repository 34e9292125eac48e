Imports MELDAREL.Device

''' <summary>
''' Example ADDRESS PORT: opens the device, waits until its data is on date, prints the model,
''' firmware and zones, and closes.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim neo As New NEO240EN()
        neo.pOpen(args(0), Integer.Parse(args(1)))
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        Do Until neo.OnDate(NEO240EN.NEO_DATA_VERSIONS.ALL) Or DateTime.Now > until
            Threading.Thread.Sleep(100)
        Loop
        Dim cfg = neo.NeoConfig
        Console.WriteLine("Model: " & cfg.deviceInfo.modelo & ", firmware: " & cfg.deviceInfo.ap_ver)
        Dim zones As UShort
        neo.foGetZonesCount(zones)
        Console.WriteLine("Zones: " & zones)
        For z As Integer = 1 To zones
            With cfg.zm.zones(z - 1)
                Console.WriteLine("Zone " & z & ": " & .name & ", gain " & .gain & ", source " & .source)
            End With
        Next
        neo.pClose()
    End Sub
End Module
