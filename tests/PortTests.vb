<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PortTests
    <Fact>
    Public Sub OpensAndConfiguresThePort()
        Using oDevice As New PtyDevice
            ' Settings takes baud rate, parity, data bits and stop bits in the form "9600,E,7,2"
            ' and is read back in the same form.
            Dim oGNet As New GNetPlus With {.PortName = oDevice.PortName, .Settings = "9600,E,7,2", _
                .Handshaking = GNetPlus.HandshakeConstants.comRtsCts}
            oGNet.PortOpen = True
            Assert.True(oGNet.PortOpen)
            ' Both timeouts can be set while the port is open and read back unchanged.
            oGNet.InputTimeout = 250
            oGNet.OutputTimeout = 777
            Assert.Equal("9600,E,7,2", oGNet.Settings)
            Assert.Equal(GNetPlus.HandshakeConstants.comRtsCts, oGNet.Handshaking)
            Assert.Equal(250, oGNet.InputTimeout)
            Assert.Equal(777, oGNet.OutputTimeout)
            oGNet.PortOpen = False
            Assert.False(oGNet.PortOpen)

            ' CommPort and PortName are kept in step: CommPort 5 gives "COM5", and "COM3:" gives
            ' CommPort 3, with the colon ignored.
            oGNet.CommPort = 5
            Assert.Equal("COM5", oGNet.PortName)
            oGNet.PortName = "COM3:"
            Assert.Equal(3S, oGNet.CommPort)

            ' Opening a path that does not exist does not throw. PortOpen stays False, the code is
            ' IDS_GNET_ERR_UNKNOWN and GNetErrorCodeStr holds the system's message.
            oGNet.PortName = oDevice.PortName & "-missing"
            oGNet.PortOpen = True
            Assert.False(oGNet.PortOpen)
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_UNKNOWN, oGNet.GNetErrorCode())
            Assert.Contains("No such file", oGNet.GNetErrorCodeStr())
        End Using
    End Sub

    <Fact>
    Public Sub SendsAndReceivesPlainBytes()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim oEvents As New List(Of GNetPlus.CommEventConstants)
            AddHandler oGNet.OnComm, Sub() oEvents.Add(oGNet.CommEvent)

            ' Output accepts a byte array, a string and a single Byte, and the device reads all
            ' five bytes in that order.
            oGNet.Output = New Byte() {&H61, &H62}
            oGNet.Output = "cd"
            oGNet.Output = CByte(&H65)
            Assert.Equal(Encoding.ASCII.GetBytes("abcde"), oDevice.Received(5))

            oDevice.Send(Encoding.ASCII.GetBytes("hello"))
            ' The wait lasts until OnComm has fired and all five bytes of "hello" sit in the input
            ' buffer.
            Assert.True(PtyDevice.Pump(oGNet, Function() oEvents.Count > 0 AndAlso oGNet.InBufferCount = 5))
            Assert.Equal(GNetPlus.CommEventConstants.comEvReceive, oEvents(0))
            oGNet.OutBufferCount = 0
            ' InputLen 2 makes each Input read take two bytes: binary mode gives "he" as bytes,
            ' then text mode gives "ll" as a String.
            oGNet.InputLen = 2
            Assert.Equal(Encoding.ASCII.GetBytes("he"), oGNet.Input)
            oGNet.InputMode = GNetPlus.InputModeConstants.comInputModeText
            Assert.Equal("ll", oGNet.Input)
            ' Setting InBufferCount to 0 throws away the remaining "o", so Input returns Nothing.
            oGNet.InBufferCount = 0
            Assert.Null(oGNet.Input)
        End Using
    End Sub

    <Fact>
    Public Sub MonitorsSeeTheTrafficOnlyWhenOn()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim oSeen As New Dictionary(Of String, List(Of Byte))
            AddHandler oGNet.OnMonitor, _
                Sub(iType As GNetPlus.CommMonitorTypeConstants, iEvent As GNetPlus.CommMonitorEventConstants, ByRef bBuffer() As Byte)
                    Dim szKey As String = iType.ToString() & " " & iEvent.ToString()
                    If Not oSeen.ContainsKey(szKey) Then oSeen(szKey) = New List(Of Byte)
                    oSeen(szKey).AddRange(bBuffer)
                End Sub
            Dim bQuery() As Byte = PtyDevice.Frame(0, 1), bReply() As Byte = PtyDevice.Ack(0, &H41)
            Dim bCommand() As Byte = PtyDevice.Line("abc"), bAnswer() As Byte = PtyDevice.Line("ABC")

            ' The monitor types are flags combined with Or. RAW and GNetPlus together give four
            ' keys, one per type and direction, each holding the whole query or reply frame.
            oGNet.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW Or _
                GNetPlus.CommMonitorTypeConstants.comMonitorGNetPlus
            oDevice.Answer(bReply)
            Assert.True(oGNet.Query(1))
            Assert.Equal(4, oSeen.Count)
            Assert.Equal(bQuery, oSeen("comMonitorRAW comEvOutput"))
            Assert.Equal(bQuery, oSeen("comMonitorGNetPlus comEvOutput"))
            Assert.Equal(bReply, oSeen("comMonitorRAW comEvInput"))
            Assert.Equal(bReply, oSeen("comMonitorGNetPlus comEvInput"))

            oSeen.Clear()
            ' With only GNet monitoring on, just the line and its answer are seen, under two keys.
            oGNet.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorGNet
            oDevice.Answer(bAnswer)
            Assert.Equal("ABC", oGNet.SendGNetCMD("abc"))
            Assert.Equal(2, oSeen.Count)
            Assert.Equal(bCommand, oSeen("comMonitorGNet comEvOutput"))
            Assert.Equal(bAnswer, oSeen("comMonitorGNet comEvInput"))

            oSeen.Clear()
            ' With comMonitorNone, neither a frame nor a line raises OnMonitor.
            oGNet.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorNone
            oDevice.Answer(bReply, bAnswer)
            Assert.True(oGNet.Query(1))
            Assert.Equal("ABC", oGNet.SendGNetCMD("abc"))
            Assert.Empty(oSeen)

            ' A handler that throws once must not stop all later input from being parsed.
            Dim bThrow As Boolean = True
            ' This handler throws on the first monitored input only, after clearing bThrow so Pump
            ' can see that it ran; the later "hello" must still reach the buffer as five bytes.
            AddHandler oGNet.OnMonitor, _
                Sub(iType As GNetPlus.CommMonitorTypeConstants, iEvent As GNetPlus.CommMonitorEventConstants, ByRef bBuffer() As Byte)
                    If bThrow Then bThrow = False : Throw New InvalidOperationException()
                End Sub
            oGNet.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW
            oDevice.Send(Encoding.ASCII.GetBytes("x"))
            Assert.True(PtyDevice.Pump(oGNet, Function() Not bThrow))
            oDevice.Send(Encoding.ASCII.GetBytes("hello"))
            Assert.True(PtyDevice.Pump(oGNet, Function() oGNet.InBufferCount = 5))
        End Using
    End Sub
End Class
