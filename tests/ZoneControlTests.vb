Imports MELDAREL.Device
Imports Xunit

''' <summary>One stand-in device and one driver opened on it, shared by the tests of a class.</summary>
Public Class OpenDevice
    Implements IDisposable
    ''' <summary>
    ''' Constructed with 0 and declared before Neo, so field initialization order guarantees the
    ''' device exists when Open runs.
    ''' </summary>
    Public ReadOnly Device As New NeoDevice.NeoDevice(0)
    Public ReadOnly Neo As NEO240EN = Open(Device)

    ''' <summary>
    ''' Closes the driver before disposing the device it was opened on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Neo.pClose()
        Device.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one OpenDevice for the whole class and hands it to every test, so driver and device
''' state carries over between tests.
''' </summary>
Public Class ZoneControlTests
    Implements IClassFixture(Of OpenDevice)
    Private ReadOnly device As NeoDevice.NeoDevice
    Private ReadOnly neo As NEO240EN

    Public Sub New(fixture As OpenDevice)
        device = fixture.Device
        neo = fixture.Neo
    End Sub

    ''' <summary>
    ''' Polls the driver's NeoConfig through WaitFor until check passes, with 10 as the WaitFor
    ''' limit, and returns WaitFor's result.
    ''' </summary>
    Private Function Shows(check As Func(Of NEO240EN.sNEO240EN_NEO_CONFIG, Boolean)) As Boolean
        Return WaitFor(Function() check(neo.NeoConfig), 10)
    End Function

    <Fact>
    Public Sub ZoneVolumeOneThenAllInOneCall()
        ' Zone numbers passed to the setters are 1-based while the config arrays are 0-based, so
        ' zone 2 is read back as zones(1).
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneVolume(2, -35)))
        Assert.True(Shows(Function(c) c.zm.zones(1).gain = -35))
        Assert.Equal(-35, CInt(device.Zones(1).Gain))

        Dim gains As SByte() = {-11, -12, -13, -14}
        ' The array overload pairs each zone number with the gain at the same index, so zone 1
        ' gets -11 and zone 4 gets -14.
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneVolume(New UShort() {1, 2, 3, 4}, gains)))
        ' SequenceEqual also compares lengths, so this passes only if the config holds exactly
        ' four zones.
        Assert.True(Shows(Function(c) c.zm.zones.Select(Function(z) z.gain).SequenceEqual(gains)))
    End Sub

    <Fact>
    Public Sub ZoneVolumeWaitingForDataOnDate()
        ' NeoConfig is read straight after the call without Shows, so passing True must leave the
        ' config already updated when the call returns.
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneVolume(3, -40, True)))
        Assert.Equal(-40, CInt(neo.NeoConfig.zm.zones(2).gain))
    End Sub

    <Fact>
    Public Sub RouteOneZoneThenSeveral()
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneRoute(1, 7)))
        Assert.True(Shows(Function(c) c.zm.zones(0).source = 7))

        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneMultiRoute(New UShort() {2, 4}, New Byte() {5, 6})))
        Assert.True(Shows(Function(c) c.zm.zones(1).source = 5 And c.zm.zones(3).source = 6))
        ' Zone 1's source of 7 from the single-zone route must survive the multi-route call, which
        ' touched only zones 2 and 4.
        Assert.Equal(7, CInt(device.Zones(0).Source))
    End Sub

    <Fact>
    Public Sub MuteZoneAndSourceVolumeAndMute()
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneMute(4, True)))
        Assert.True(Shows(Function(c) c.zm.zones(3).mute))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneMute(4, False)))
        Assert.True(Shows(Function(c) Not c.zm.zones(3).mute))

        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetSourceVolume(3, -25)))
        Assert.True(Shows(Function(c) c.zm.sources(2).gain = -25))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetSourceMute(3, True)))
        Assert.True(Shows(Function(c) c.zm.sources(2).mute))
    End Sub

    <Fact>
    Public Sub ZoneVolumeChecks()
        ' Zone 5 lies past the four zones, while -101 is rejected as a volume before any send.
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_ITEM_DOESNT_EXIST, State(neo.foSetZoneVolume(5, -10)))
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_INVALID_VOLUME, State(neo.foSetZoneVolume(1, -101)))
        ' A count mismatch between zones and gains, or empty arrays, gives ERROR_INVALID_OPERANDS.
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_INVALID_OPERANDS, State(neo.foSetZoneVolume(New UShort() {1, 2}, New SByte() {-10})))
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_INVALID_OPERANDS, State(neo.foSetZoneVolume(New UShort() {}, New SByte() {})))
    End Sub

    <Fact>
    Public Sub RouteAndSourceChecks()
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_ITEM_DOESNT_EXIST, State(neo.foSetZoneRoute(9, 1)))
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_INVALID_OPERANDS, State(neo.foSetZoneMultiRoute(New UShort() {1}, New Byte() {1, 2})))
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_INVALID_VOLUME, State(neo.foSetSourceVolume(1, 11)))
    End Sub

    <Fact>
    Public Sub SettersAfterCloseAreNotConnected()
        ' Uses its own device and driver so that closing here leaves the shared fixture open.
        Using device As New NeoDevice.NeoDevice(0)
            Dim closed As NEO240EN = Open(device)
            closed.pClose()
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(closed.foSetZoneVolume(1, -10)))
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(closed.foSetZoneRoute(1, 2)))
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(closed.foSetZoneMute(1, True)))
            Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(closed.foSetSourceVolume(1, -10)))
        End Using
    End Sub
End Class
