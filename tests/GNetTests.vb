''' <summary>
''' Checks plain-text GNet lines: an unasked line becomes an OnGNetEvent, an unanswered command is
''' sent once per GNetRetry attempt, and the checksum is added to commands and checked on replies
''' when both flags are True.
''' </summary>
Public Class GNetTests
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

    <Fact>
    Public Sub SendsACommandAndChecksTheReply()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()

            ' "ABC" sums to &HC6, "abc" to &H126.
            oDevice.Answer(PtyDevice.Line("ABCC6"), PtyDevice.Line("ABCC7"), PtyDevice.Line("ABC12"))
            Assert.Equal("ABC", oGNet.SendGNetCMD("abc", True, True))
            ' With both flags, the low byte of the sum goes out as two hex digits, so &H126 gives
            ' "26". A reply must end with its own sum in the same way, so "ABCC6" returns "ABC"
            ' and "ABCC7" fails; without the flags, the reply comes back whole.
            Assert.Equal(PtyDevice.Line("abc26"), oDevice.Requests(0))
            Assert.Null(oGNet.SendGNetCMD("abc", True, True))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oGNet.GNetErrorCode())
            Assert.Equal("ABC12", oGNet.SendGNetCMD("abc"))
            Assert.Equal(PtyDevice.Line("abc"), oDevice.Requests(2))
        End Using
    End Sub
End Class
