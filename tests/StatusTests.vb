Imports MELDAREL.Device
Imports Xunit

''' <summary>
''' Makes status changes on a NeoDevice through its Change method and checks how the driver shared
''' by the OpenDevice fixture reports them: emergency and ACSI events, zone fault and disarm flags,
''' vumeters and amplifier supervision. The device and driver persist across these tests, so a test
''' that sets a state clears it again.
''' </summary>
Public Class StatusTests
    Implements IClassFixture(Of OpenDevice)
    Private ReadOnly device As NeoDevice.NeoDevice
    Private ReadOnly neo As NEO240EN

    Public Sub New(fixture As OpenDevice)
        device = fixture.Device
        neo = fixture.Neo
    End Sub

    <Fact>
    Public Sub EmergencyOnAndOff()
        Dim reported As New List(Of Boolean)
        AddHandler neo.evEMGStatusChanged, Sub(ip, active) reported.Add(active)
        device.Change(Sub() device.Emergency = True)
        Assert.True(WaitFor(Function() neo.EmergencyStatusActive(0)))
        Assert.True(WaitFor(Function() neo.EmergencyStatusActive(1)))
        ' While the emergency is active, a volume change is refused with the EMG error, and the
        ' same call succeeds once the emergency has cleared.
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE, State(neo.foSetZoneVolume(1, -10)))

        device.Change(Sub() device.Emergency = False)
        Assert.True(WaitFor(Function() Not neo.EmergencyStatusActive(0)))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneVolume(1, -10)))
        Assert.Equal({True, False}, reported.ToArray())
    End Sub

    <Fact>
    Public Sub AcsiModeRaisesItsEvent()
        Dim reported As New List(Of Boolean)
        AddHandler neo.evAcsiModeChanged, Sub(ip, active) reported.Add(active)
        device.Change(Sub() device.AcsiMode = True)
        Assert.True(WaitFor(Function() reported.Count = 1))
        device.Change(Sub() device.AcsiMode = False)
        Assert.True(WaitFor(Function() reported.Count = 2))
        Assert.Equal({True, False}, reported.ToArray())
    End Sub

    <Fact>
    Public Sub ZoneFaultAndDisarm()
        device.Change(Sub()
                          device.Zones(2).Fault = True
                          device.Zones(3).Disarmed = True
                      End Sub)
        ' Zones(2) is zone 3, so its fault shows at FailureStatusActive(3), and the disarm of
        ' Zones(3) shows at DisarmStatusActive(4); index 0 is also expected true while zone 3 is
        ' faulted, and zone 1 stays clear.
        Assert.True(WaitFor(Function() neo.FailureStatusActive(3) And neo.DisarmStatusActive(4)))
        Assert.False(neo.FailureStatusActive(1))
        Assert.True(WaitFor(Function() neo.FailureStatusActive(0)))
        device.Change(Sub()
                          device.Zones(2).Fault = False
                          device.Zones(3).Disarmed = False
                      End Sub)
        Assert.True(WaitFor(Function() Not neo.FailureStatusActive(3) And Not neo.DisarmStatusActive(4)))
    End Sub

    <Fact>
    Public Sub VumetersFollowGainAndMute()
        Dim vum As SByte
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetSourceVolume(2, -33)))
        neo.startVumetersRead(False)
        ' The meter of source 2 is awaited at the gain just set, -33, and the ten-second limit
        ' covers the first reads after startVumetersRead.
        Assert.True(WaitFor(Function() neo.foGetSourceVumeter(2, vum) IsNot Nothing AndAlso vum = -33, 10))
        ' Zone 1 holds outputs 1 and 2; its meter is the louder of the two.
        Assert.True(WaitFor(Function() neo.foGetZoneVumeter(1, vum) IsNot Nothing AndAlso vum = device.Outputs(0).Gain, 10))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneMute(1, True)))
        ' While the zone is muted, its meter is expected to read -100.
        Assert.True(WaitFor(Function() neo.foGetZoneVumeter(1, vum) IsNot Nothing AndAlso vum = -100, 10))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetZoneMute(1, False)))

        neo.stopVumetersRead()
        ' Once the reads have stopped, the gain change to -44 still reaches NeoConfig, but the
        ' meter of source 2 keeps -33; the pauses let any read already under way finish.
        Threading.Thread.Sleep(500)
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetSourceVolume(2, -44)))
        Assert.True(WaitFor(Function() neo.NeoConfig.zm.sources(1).gain = -44, 10))
        Threading.Thread.Sleep(500)
        neo.foGetSourceVumeter(2, vum)
        Assert.Equal(-33, CInt(vum))

        ' Source 99 is out of range, and a driver that was never opened answers not connected for
        ' meter reads too.
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_INVALID_OPERANDS, State(neo.foGetSourceVumeter(99, vum)))
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(New NEO240EN().foGetZoneVumeter(1, vum)))
    End Sub

    <Fact>
    Public Sub AmplifierSupervisionShowsTheDeviceValues()
        ' amp stays Nothing until supervision data arrives; amplifier 1's temperature is compared
        ' with the device's value, and channel 0 with the load and gain of output 1.
        Assert.True(WaitFor(Function() neo.ampSupervisionData.amp IsNot Nothing AndAlso neo.ampSupervisionData.amp(1).temp = device.AmpTemperature, 5))
        Dim ch = neo.ampSupervisionData.ch(0)
        Assert.Equal(device.LoadOhms, ch.zSense)
        Assert.Equal(CSng(device.Outputs(0).Gain), ch.currGain)
    End Sub
End Class
