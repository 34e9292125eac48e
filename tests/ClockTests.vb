Imports MELDAREL.Device
Imports Xunit

''' <summary>
''' Checks the clock calls on one connected driver shared by the class through the OpenDevice
''' fixture: a time that is set must read back within a few seconds, and a driver that was never
''' opened must answer not connected. Each call returns a Collection whose "state" entry State
''' converts to a NEO_RESULT.
''' </summary>
Public Class ClockTests
    Implements IClassFixture(Of OpenDevice)
    Private ReadOnly neo As NEO240EN

    Public Sub New(fixture As OpenDevice)
        neo = fixture.Neo
    End Sub

    <Fact>
    Public Sub SetAPastDateThenNowAndReadThemBack()
        neo.foSetTimeAutoUpdateEnable(False)
        Dim past As New DateTime(2031, 5, 6, 7, 8, 9)
        Dim read As DateTime
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetTime(past)))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foGetDeviceTime(read)))
        ' The window allows three seconds of clock advance between the set and the read, so a time
        ' set at 07:08:09 passes if it reads back as 07:08:12 or earlier.
        Assert.InRange(read, past, past.AddSeconds(3))

        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foSetTime()))
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.foGetDeviceTime(read)))
        Assert.InRange(read, DateTime.Now.AddSeconds(-3), DateTime.Now.AddSeconds(1))
    End Sub

    <Fact>
    Public Sub ClockCallsBeforeOpenAreNotConnected()
        Dim closed As New NEO240EN()
        Dim read As DateTime
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(closed.foSetTime()))
        Assert.Equal(NEO240EN.NEO_RESULT.ERROR_NOT_CONNECTED, State(closed.foGetDeviceTime(read)))
    End Sub
End Class
