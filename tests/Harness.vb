Imports MELDAREL.Device
Imports Xunit

' The drivers of one process share their working folder, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    ''' <summary>Waits up to seconds for condition; returns its last value.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition() Or DateTime.Now > until
            Threading.Thread.Sleep(50)
        Loop
        Return condition()
    End Function

    ''' <summary>Opens a driver on the stand-in and waits until all its data is on date.</summary>
    Public Function Open(device As NeoDevice.NeoDevice) As NEO240EN
        Dim neo As New NEO240EN()
        Assert.Equal(NEO240EN.NEO_RESULT.OK, State(neo.pOpen("127.0.0.1", device.Port)))
        Assert.True(WaitFor(Function() neo.OnDate(NEO240EN.NEO_DATA_VERSIONS.ALL)))
        Return neo
    End Function

    Public Function State(result As Collection) As NEO240EN.NEO_RESULT
        Return CType(result("state"), NEO240EN.NEO_RESULT)
    End Function
End Module
