Public Class GNetTests
    ' Job 11.
    <Fact>
    Public Sub UnsolicitedLineRaisesOnGNetEvent()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim szEvent As String = Nothing
            AddHandler oGNet.OnGNetEvent, Sub(szText) szEvent = szText

            oDevice.Send(PtyDevice.Line("CARD 1234"))
            Assert.True(PtyDevice.Pump(oGNet, Function() szEvent IsNot Nothing))
            Assert.Equal("CARD 1234", szEvent)
        End Using
    End Sub

    ' Job 11: no answer.
    <Fact>
    Public Sub UnansweredCommandTimesOutAfterEveryAttempt()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            oGNet.GNetRetry = 2
            oGNet.GNetCancel()

            Assert.Null(oGNet.SendGNetCMD("abc"))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, oGNet.GNetErrorCode())
            Assert.Equal(2, oDevice.Requests.Length)
        End Using
    End Sub
End Class
