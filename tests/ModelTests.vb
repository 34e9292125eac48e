Imports MELDAREL.Device
Imports Xunit

''' <summary>
''' Checks the model name text of NEO8120, both plain and with a standalone role added when the
''' second argument is True.
''' </summary>
Public Class ModelTests
    <Fact>
    Public Sub ModelNamesWithAndWithoutRole()
        Assert.Equal("NEO8120", NEO240EN.fsGetNeoDeviceModelsString(NEO240EN.NEO_DEVICE_MODELS.NEO8120))
        Assert.Equal("NEO8120 (standalone)", NEO240EN.fsGetNeoDeviceModelsString(NEO240EN.NEO_DEVICE_MODELS.NEO8120standalone, True))
    End Sub
End Class
