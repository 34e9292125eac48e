Imports MELDAREL.Device
Imports Xunit

''' <summary>
''' Checks that opening a driver against a fresh NeoDevice reads its whole configuration, that
''' closing the driver ends its traffic, and that a driver that was never opened answers not
''' connected. Opening counts as done once OnDate(ALL) is true, and the device's own counters then
''' show what the driver asked for.
''' </summary>
Public Class ConnectionTests
    <Fact>
    Public Sub OpenReadsTheDeviceConfiguration()
        Using device As New NeoDevice.NeoDevice(0)
            Dim neo As New NEO240EN()
            Dim raised As Boolean
            ' The handler only records that data_On_Date fired, and the flag is checked after
            ' OnDate(ALL) turns true.
            AddHandler neo.data_On_Date, Sub() raised = True
            neo.pOpen("127.0.0.1", device.Port)
            Assert.True(WaitFor(Function() neo.Connected))
            Assert.True(WaitFor(Function() neo.OnDate(NEO240EN.NEO_DATA_VERSIONS.ALL)))
            Assert.True(raised)

            Dim cfg = neo.NeoConfig
            Assert.Equal(NEO240EN.NEO_DEVICE_MODELS.NEO8120, cfg.deviceInfo.modelCode)
            Assert.Equal("NEO8120", cfg.deviceInfo.modelo)
            Assert.Equal(125, CInt(cfg.deviceInfo.etxFwVer))
            Assert.True(cfg.deviceInfo.master)
            Assert.Equal(device.Sources.Count, cfg.zm.sources.Length)
            Assert.Equal(device.Zones(1).Gain, cfg.zm.zones(1).gain)
            Assert.Equal(device.Zones(1).Source, cfg.zm.zones(1).source)
            Assert.Equal("Zone #2", cfg.zm.zones(1).name)
            ' Each zone record carries its name: one reply, read past the names, holds every zone.
            Assert.Equal({1}, device.ZoneReads.Distinct().ToArray())
            Dim zones As UShort
            Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foGetZonesCount(zones)))
            Assert.Equal(device.Zones.Count, CInt(zones))
            Assert.Equal(device.InstallationVersion, neo.InstallationVersion)
            neo.pClose()
        End Using
    End Sub

    <Fact>
    Public Sub CloseStopsTheLink()
        Using device As New NeoDevice.NeoDevice(0)
            Dim neo As NEO240EN = Open(device)
            neo.pClose()
            Assert.False(neo.Connected)
            ' The first pause lets packets already under way arrive before the ping count is
            ' taken, and an unchanged count after a further 1.5 seconds shows no pings follow the
            ' close.
            Threading.Thread.Sleep(200)
            Dim pings As Integer = device.PingCount
            Threading.Thread.Sleep(1500)
            Assert.Equal(pings, device.PingCount)
        End Using
    End Sub

    <Fact>
    Public Sub ZonesCountBeforeOpenIsNotConnected()
        Dim zones As UShort
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(New NEO240EN().foGetZonesCount(zones)))
    End Sub
End Class
