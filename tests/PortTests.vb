<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PortTests
    ' Job 1.
    <Fact>
    Public Sub OpensAndConfiguresThePort()
        Using oDevice As New PtyDevice
            Dim oGNet As New GNetPlus With {.PortName = oDevice.PortName, .Settings = "9600,E,7,2"}
            oGNet.PortOpen = True
            Assert.True(oGNet.PortOpen)
            oGNet.InputTimeout = 250
            Assert.Equal("9600,E,7,2", oGNet.Settings)
            Assert.Equal(250, oGNet.InputTimeout)
            oGNet.PortOpen = False
            Assert.False(oGNet.PortOpen)

            oGNet.PortName = oDevice.PortName & "-missing"
            oGNet.PortOpen = True
            Assert.False(oGNet.PortOpen)
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_UNKNOWN, oGNet.GNetErrorCode())
            Assert.Contains("No such file", oGNet.GNetErrorCodeStr())
        End Using
    End Sub
End Class
