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
End Class
