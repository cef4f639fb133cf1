Public Class GNetPlusTests
    ' Job 4.
    <Fact>
    Public Sub QuerySendsAFrameAndReadsTheReply()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim szValue As String = Nothing

            oDevice.Answer(PtyDevice.Ack(0, &H41, &H42))
            Assert.True(oGNet.Query(1, New Byte() {&H10, &H20}))
            Assert.True(oGNet.GetReplyValue(szValue))
            Assert.Equal("AB", szValue)
            Dim bFrame() As Byte = PtyDevice.Frame(0, 1, &H10, &H20)
            Assert.Equal(New Byte() {1, 0, 1, 2, &H10, &H20}, bFrame.Take(6))
            Assert.Equal(bFrame, oDevice.Requests(0))

            oDevice.Answer(PtyDevice.Nak(0, 3))
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_EMPTY, oGNet.GNetErrorCode())
            Assert.Equal("Empty", oGNet.GNetErrorCodeStr())

            Dim bBadCRC() As Byte = PtyDevice.Ack(0, &H41)
            bBadCRC(bBadCRC.Length - 1) = CByte(bBadCRC(bBadCRC.Length - 1) Xor &HFF)
            oDevice.Answer(bBadCRC)
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oGNet.GNetErrorCode())

            oGNet.GNetRetry = 2
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, oGNet.GNetErrorCode())
            Assert.Equal(5, oDevice.Requests.Length)

            oGNet.PortOpen = False
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, oGNet.GNetErrorCode())
        End Using
    End Sub

    ' Job 10.
    <Fact>
    Public Sub EventFrameRaisesOnGNetPlus()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim oEvents As New List(Of Integer)
            AddHandler oGNet.OnGNetPlus, Sub(iEvent) oEvents.Add(iEvent)

            Dim bBadCRC() As Byte = PtyDevice.Frame(0, 18, 9, 0, 0, 0)
            bBadCRC(bBadCRC.Length - 2) = CByte(bBadCRC(bBadCRC.Length - 2) Xor &HFF)
            oDevice.Send(bBadCRC)
            oDevice.Send(PtyDevice.Frame(0, 18, 7, 0, 0, 0))
            Assert.True(PtyDevice.Pump(oGNet, Function() oEvents.Count > 0))
            Assert.Equal(New Integer() {7}, oEvents)
        End Using
    End Sub
End Class
