Imports MELDAREL.Device
Imports Xunit

''' <summary>
''' Checks that zone and source names and descriptions written through the driver are kept by the
''' device and come back to a newly opened driver. Over-long text, a zone that does not exist and a
''' closed link each give their own error.
''' </summary>
Public Class NameTests
    <Fact>
    Public Sub NamesReachTheDeviceAndComeBack()
        Using device As New NeoDevice.NeoDevice(0)
            Dim neo As NEO240EN = Open(device)
            Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneExtraInfo(2, "Hall", "Ground floor hall")))
            Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetSourceExtraInfo(3, "Tuner", "FM tuner")))
            ' The ZM_EXTRA_INFO version is taken after the writes, and waiting for it to change
            ' shows that the device has applied them before the driver is closed.
            Dim version As Byte = device.Versions(NeoDevice.NeoDevice.ZM_EXTRA_INFO)
            Assert.True(WaitFor(Function() device.Versions(NeoDevice.NeoDevice.ZM_EXTRA_INFO) <> version))
            neo.pClose()

            Dim fresh As NEO240EN = Open(device)
            Dim cfg = fresh.NeoConfig
            ' The calls number items from 1 and the arrays from 0, so zone 2 is zones(1) and
            ' source 3 is sources(2); zone 1, which was not written, keeps its default name.
            Assert.Equal("Hall", cfg.zm.zones(1).name)
            Assert.Equal("Ground floor hall", cfg.zm.zones(1).desc)
            Assert.Equal("Tuner", cfg.zm.sources(2).name)
            Assert.Equal("FM tuner", cfg.zm.sources(2).desc)
            Assert.Equal("Zone #1", cfg.zm.zones(0).name)
            fresh.pClose()
        End Using
    End Sub

    <Fact>
    Public Sub NameChecks()
        Using device As New NeoDevice.NeoDevice(0)
            Dim neo As NEO240EN = Open(device)
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NAME_TOO_LONG, State(neo.foSetZoneExtraInfo(1, New String("n"c, 33), "")))
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_DESCRIPTION_TOO_LONG, State(neo.foSetSourceExtraInfo(1, "", New String("d"c, 65))))
            ' Zone 5 is out of range for the device, so the call gives ERROR_ITEM_DOESNT_EXIST.
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_ITEM_DOESNT_EXIST, State(neo.foSetZoneExtraInfo(5, "x", "")))
            neo.pClose()
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(neo.foSetZoneExtraInfo(1, "x", "")))
        End Using
    End Sub
End Class
