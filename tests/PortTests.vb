<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PortTests
    ' Job 1.
    <Fact>
    Public Sub OpensAndConfiguresThePort()
        Using oDevice As New PtyDevice
            Dim oGNet As New GNetPlus With {.PortName = oDevice.PortName, .Settings = "9600,E,7,2", _
                .Handshaking = GNetPlus.HandshakeConstants.comRtsCts}
            oGNet.PortOpen = True
            Assert.True(oGNet.PortOpen)
            oGNet.InputTimeout = 250
            oGNet.OutputTimeout = 777
            Assert.Equal("9600,E,7,2", oGNet.Settings)
            Assert.Equal(GNetPlus.HandshakeConstants.comRtsCts, oGNet.Handshaking)
            Assert.Equal(250, oGNet.InputTimeout)
            Assert.Equal(777, oGNet.OutputTimeout)
            oGNet.PortOpen = False
            Assert.False(oGNet.PortOpen)

            oGNet.PortName = oDevice.PortName & "-missing"
            oGNet.PortOpen = True
            Assert.False(oGNet.PortOpen)
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_UNKNOWN, oGNet.GNetErrorCode())
            Assert.Contains("No such file", oGNet.GNetErrorCodeStr())
        End Using
    End Sub

    ' Job 2.
    <Fact>
    Public Sub SendsAndReceivesPlainBytes()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim oEvents As New List(Of GNetPlus.CommEventConstants)
            AddHandler oGNet.OnComm, Sub() oEvents.Add(oGNet.CommEvent)

            oDevice.Send(Encoding.ASCII.GetBytes("hello"))
            Assert.True(PtyDevice.Pump(oGNet, Function() oEvents.Count > 0))
            Assert.Equal(GNetPlus.CommEventConstants.comEvReceive, oEvents(0))
            oGNet.OutBufferCount = 0
            Assert.Equal(Encoding.ASCII.GetBytes("hello"), oGNet.Input)
        End Using
    End Sub
End Class
