''' <summary>
''' Checks the GNetPlus device commands against a PtyDevice that replies from a queue. Each step
''' queues the frames the device should send back with Answer before it makes the call, because the
''' device replies only once a request has fully arrived. The step then checks the return value,
''' GNetErrorCode and the exact request bytes kept in Requests, whose index counts every request
''' made so far in that test. Expected frames and their CRCs come from the same Frame, Ack and Nak
''' helpers as the answers, so a frame layout is defined in one place.
''' </summary>
Public Class GNetPlusTests
    <Fact>
    Public Sub QuerySendsAFrameAndReadsTheReply()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim szValue As String = Nothing

            ' Ack(0, &H41, &H42) is an ACK carrying the data bytes "AB"; GetReplyValue hands back
            ' the data of the last Query as text.
            oDevice.Answer(PtyDevice.Ack(0, &H41, &H42))
            Assert.True(oGNet.Query(1, New Byte() {&H10, &H20}))
            Assert.True(oGNet.GetReplyValue(szValue))
            Assert.Equal("AB", szValue)
            Dim bFrame() As Byte = PtyDevice.Frame(0, 1, &H10, &H20)
            ' The first six bytes are SOH 1, address 0, function 1, length 2 and the two data
            ' bytes; the two CRC bytes after them are checked by the full comparison on the next
            ' line.
            Assert.Equal(New Byte() {1, 0, 1, 2, &H10, &H20}, bFrame.Take(6))
            Assert.Equal(bFrame, oDevice.Requests(0))

            ' NAK code 3 is reported as IDS_MF_ERR_EMPTY, whose text is "Empty".
            oDevice.Answer(PtyDevice.Nak(0, 3))
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_EMPTY, oGNet.GNetErrorCode())
            Assert.Equal("Empty", oGNet.GNetErrorCodeStr())

            Dim bBadCRC() As Byte = PtyDevice.Ack(0, &H41)
            ' XOR with &HFF flips every bit of the CRC low byte, so the frame can never pass the
            ' check and the query fails with IDS_GNET_ERR_GNETCHKERR.
            bBadCRC(bBadCRC.Length - 1) = CByte(bBadCRC(bBadCRC.Length - 1) Xor &HFF)
            oDevice.Answer(bBadCRC)
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oGNet.GNetErrorCode())

            ' No answers are left, so the device stays silent; with GNetRetry 2 the query goes out
            ' twice before IDS_GNET_ERR_TIMEOUT, taking Requests from 3 to 5.
            oGNet.GNetRetry = 2
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, oGNet.GNetErrorCode())
            Assert.Equal(5, oDevice.Requests.Length)

            Dim bBusy As Boolean
            ' With RAW monitoring on, the handler runs while the query is in progress: it records
            ' that GNetBusy is True, then cancels. Query then ends with IDS_GNET_ERR_USERCANCEL
            ' and GNetBusy is False again.
            AddHandler oGNet.OnMonitor, _
                Sub()
                    bBusy = oGNet.GNetBusy
                    oGNet.GNetCancel()
                End Sub
            oGNet.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_USERCANCEL, oGNet.GNetErrorCode())
            Assert.True(bBusy)
            Assert.False(oGNet.GNetBusy)

            ' Once the port is closed, Query fails with IDS_GNET_ERR_PORTCLOSE.
            oGNet.PortOpen = False
            Assert.False(oGNet.Query(1))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, oGNet.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub EventFrameRaisesOnGNetPlus()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim oEvents As New List(Of Integer)
            AddHandler oGNet.OnGNetPlus, Sub(iEvent) oEvents.Add(iEvent)

            ' Function 18 frames arrive unasked. This one gets a corrupted CRC high byte and must
            ' be dropped without raising anything, so only the good frame that follows, which
            ' carries 7 where this one carries 9, may produce an event.
            Dim bBadCRC() As Byte = PtyDevice.Frame(0, 18, 9, 0, 0, 0)
            bBadCRC(bBadCRC.Length - 2) = CByte(bBadCRC(bBadCRC.Length - 2) Xor &HFF)
            oDevice.Send(bBadCRC)
            oDevice.Send(PtyDevice.Frame(0, 18, 7, 0, 0, 0))
            ' Pump is needed because these frames are parsed only when InBufferCount is read and
            ' messages are pumped.
            Assert.True(PtyDevice.Pump(oGNet, Function() oEvents.Count > 0))
            Assert.Equal(New Integer() {7}, oEvents)
        End Using
    End Sub

    <Fact>
    Public Sub PollingFindsAndAddressesTheDevice()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            oGNet.GNetRetry = 1

            ' The poll ACK carries device type 1 and package size &H40, and Polling returns them
            ' as the Short &H4001, low byte first.
            oDevice.Answer(PtyDevice.Ack(3, 1, &H40))
            Assert.Equal(&H4001S, oGNet.Polling(3))
            Assert.Equal(PtyDevice.Frame(3, 0), oDevice.Requests(0))
            Assert.Equal(3, oGNet.CurrentSlaveAddr)

            ' With GNetRetry 1 the unanswered poll of address 9 is tried once and returns -1, and
            ' CurrentSlaveAddr stays 3, so only a successful poll changes the address.
            Assert.Equal(-1S, oGNet.Polling(9))
            Assert.Equal(PtyDevice.Frame(9, 0), oDevice.Requests(1))
            Assert.Equal(3, oGNet.CurrentSlaveAddr)

            ' The version is the ASCII text "V1" ended by a zero byte, which is not part of the
            ' returned string.
            oDevice.Answer(PtyDevice.Ack(3, &H56, &H31, 0))
            Assert.Equal("V1", oGNet.GetVersion())

            oDevice.Answer(PtyDevice.Ack(5))
            Assert.True(oGNet.SetSlaveAddr(5))
            ' Requests 0 to 2 were the two polls and GetVersion, so index 3 is SetSlaveAddr:
            ' function 2 sent to the old address 3 with the new address 5 as data. The ACK comes
            ' from address 5, which then becomes current.
            Assert.Equal(PtyDevice.Frame(3, 2, 5), oDevice.Requests(3))
            Assert.Equal(5, oGNet.CurrentSlaveAddr)
        End Using
    End Sub

    <Fact>
    Public Sub SetsAndReadsTheDeviceClock()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            ' These are BCD bytes for second 59, minute 45, hour 13, day of week 4, day 9, month 7
            ' and year 31. 9 July 2031 is a Wednesday, DayOfWeek 3, sent as 4.
            Dim bTime() As Byte = {&H59, &H45, &H13, 4, 9, 7, &H31}
            Dim dtClock As Date

            oDevice.Answer(PtyDevice.Ack(0), PtyDevice.Ack(0, bTime))
            Assert.True(oGNet.SetDateTime(New Date(2031, 7, 9, 13, 45, 59)))
            Assert.Equal(PtyDevice.Frame(0, 7, bTime), oDevice.Requests(0))
            Assert.True(oGNet.GetDateTime(dtClock))
            Assert.Equal(New Date(2031, 7, 9, 13, 45, 59), dtClock)

            Dim iSent As Integer = oDevice.Received(0).Length
            ' The date 31 December 1999 is refused with IDS_GNET_ERR_OUTOFSIZE. Received waits up
            ' to a second for one more byte and still finds iSent, showing that nothing was
            ' written.
            Assert.False(oGNet.SetDateTime(New Date(1999, 12, 31)))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oGNet.GNetErrorCode())
            Assert.Equal(iSent, oDevice.Received(iSent + 1).Length)
        End Using
    End Sub

    <Fact>
    Public Sub WritesAndReadsRegistersInChunks()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim bData(299) As Byte
            For i As Integer = 0 To bData.Length - 1
                bData(i) = CByte((i * 7) And &HFF)
            Next
            ' Answering Polling(0) with package size 64 sets the chunk size. Writes carry 62 data
            ' bytes because each frame's data also holds the two address bytes, while reads carry
            ' 64.
            oDevice.Answer(PtyDevice.Ack(0, 0, 64))
            oGNet.Polling(0)

            ' 300 bytes in 62-byte chunks start at 0, 62, 124, 186 and 248, so five writes are
            ' sent and the last one carries 52 bytes; these are Requests 1 to 5.
            For i As Integer = 0 To 299 Step 62
                oDevice.Answer(PtyDevice.Ack(0))
            Next
            Assert.True(oGNet.SetRegister(&H100, bData))
            For i As Integer = 0 To 299 Step 62
                ' Each chunk's address is &H100 plus its offset, high byte first; offset 62 gives
                ' &H13E, that is 1 then &H3E.
                Dim bChunk() As Byte = New Byte() {CByte((&H100 + i) >> 8), CByte((&H100 + i) And &HFF)} _
                    .Concat(bData.Skip(i).Take(62)).ToArray()
                Assert.Equal(PtyDevice.Frame(0, &HA, bChunk), oDevice.Requests(1 + i \ 62))
            Next

            For i As Integer = 0 To 299 Step 64
                oDevice.Answer(PtyDevice.Ack(0, bData.Skip(i).Take(64).ToArray()))
            Next
            Dim bRead(299) As Byte
            Assert.True(oGNet.GetRegister(&H100, bRead))
            Assert.Equal(bData, bRead)
            For i As Integer = 0 To 299 Step 64
                ' Reads start at 0, 64, 128, 192 and 256 and ask for Math.Min(64, 300 - i) bytes,
                ' so the last one asks for 44; these are Requests 6 to 10.
                Assert.Equal(PtyDevice.Frame(0, 9, CByte((&H100 + i) >> 8), CByte((&H100 + i) And &HFF), _
                    CByte(Math.Min(64, 300 - i))), oDevice.Requests(6 + i \ 64))
            Next

            Dim iValue As Integer
            ' An Integer read asks for its 4 bytes and takes them low byte first, so &H78, &H56,
            ' &H34, &H12 becomes &H12345678.
            oDevice.Answer(PtyDevice.Ack(0, &H78, &H56, &H34, &H12))
            Assert.True(oGNet.GetRegister(&H10, iValue))
            Assert.Equal(&H12345678, iValue)
            Assert.Equal(PtyDevice.Frame(0, 9, 0, &H10, 4), oDevice.Requests(11))

            ' With a third argument of 0, both the read and the write fail with
            ' IDS_GNET_ERR_OUTOFSIZE.
            Assert.False(oGNet.GetRegister(0, bRead, 0))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oGNet.GNetErrorCode())
            Assert.False(oGNet.SetRegister(0, bData, 0))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oGNet.GNetErrorCode())
        End Using
    End Sub

    <Fact>
    Public Sub AddsCountsAndReadsRecords()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()
            Dim szRecord As String = Nothing

            oDevice.Answer(PtyDevice.Ack(0))
            Assert.True(oGNet.AddRecord("card 1"))
            Assert.Equal(PtyDevice.Frame(0, &HF, Encoding.ASCII.GetBytes("card 1")), oDevice.Requests(0))
            Dim iSent As Integer = oDevice.Received(0).Length
            ' An empty record is refused with IDS_GNET_ERR_OUTOFSIZE before anything is sent, so
            ' it never appears in Requests.
            Assert.False(oGNet.AddRecord(""))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oGNet.GNetErrorCode())
            Assert.Equal(iSent, oDevice.Received(iSent + 1).Length)

            ' The count is read high byte first, unlike the register Integer above: 0, 0, 1, 2
            ' gives 1 * 256 + 2 = 258.
            oDevice.Answer(PtyDevice.Ack(0, 0, 0, 1, 2))
            Assert.Equal(258, oGNet.GetRecordCount())

            oDevice.Answer(PtyDevice.Ack(0, &H72, &H31), PtyDevice.Ack(0, &H72, &H32), PtyDevice.Nak(0, 3))
            Assert.True(oGNet.GetFirstRecord(szRecord))
            Assert.Equal("r1", szRecord)
            Assert.True(oGNet.GetNextRecord(szRecord))
            Assert.Equal("r2", szRecord)
            Assert.False(oGNet.GetNextRecord(szRecord))
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_EMPTY, oGNet.GNetErrorCode())

            oDevice.Answer(PtyDevice.Ack(0), PtyDevice.Ack(0))
            Assert.True(oGNet.EraseRecords())
            Assert.True(oGNet.RecoverRecords())
            ' Byte 2 of each request is its function: add &HF, count &HB, first &HC, next &HD
            ' twice, erase &HE and recover &H10.
            Assert.Equal(New Byte() {&HF, &HB, &HC, &HD, &HD, &HE, &H10}, oDevice.Requests.Select(Function(b) b(2)))
        End Using
    End Sub

    <Fact>
    Public Sub ResetAndISPReportTheAnswer()
        Using oDevice As New PtyDevice
            Dim oGNet As GNetPlus = oDevice.Connect()

            ' Reset is sent as function &H1E and GoToISP as &H1F; NAK code 23 is reported as
            ' IDS_MF_ERR_UNKNOWNCMD.
            oDevice.Answer(PtyDevice.Ack(0), PtyDevice.Nak(0, 23))
            Assert.True(oGNet.Reset())
            Assert.False(oGNet.GoToISP())
            Assert.Equal(GNetPlus.GNetErrorConstants.IDS_MF_ERR_UNKNOWNCMD, oGNet.GNetErrorCode())
            Assert.Equal(PtyDevice.Frame(0, &H1E), oDevice.Requests(0))
            Assert.Equal(PtyDevice.Frame(0, &H1F), oDevice.Requests(1))
        End Using
    End Sub

    <Fact>
    Public Sub SwapsByteOrder()
        ' SwapValue works without an open port and reverses the byte order of a Short, an Integer
        ' or a Long.
        Dim oGNet As New GNetPlus
        Assert.Equal(&H78563412, oGNet.SwapValue(&H12345678))
        Assert.Equal(&H3412S, oGNet.SwapValue(&H1234S))
        Assert.Equal(&H8877665544332211L, oGNet.SwapValue(&H1122334455667788L))
    End Sub
End Class
