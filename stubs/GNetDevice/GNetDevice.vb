''' <summary>
''' Stands in for the device (a reader or controller) that GNetPlus talks to, for machines that have
''' none. "GNetDevice PORT" opens PORT, the device end of a pseudo-terminal pair, at 19200,N,8,1 and
''' serves until it is stopped: GNetPlus frames sent to its address get an ACK or a NAK, and a GNet
''' line is answered with the same line.
''' </summary>
Module GNetDevice
    Private Const GNet_SOH As Byte = 1
    Private Const GNet_STX As Byte = 2
    Private Const GNet_CR As Byte = 13
    Private Const GNet_ACK As Byte = 6
    Private Const GNet_NAK As Byte = 21
    Private Const DEVICE_TYPE As Byte = 1
    Private Const PACKAGE_SIZE As Byte = 64
    Private Const VERSION As String = "GNetDevice stand-in 1.0"

    Private m_oPort As SerialPort
    Private m_bAddr As Byte = 1
    Private m_bMemory(&HFFFF) As Byte
    Private m_oRecords As New List(Of Byte())
    Private m_oErased As New List(Of Byte())
    Private m_iNextRecord As Integer
    Private m_tsClockOffset As TimeSpan

    Sub Main(ByVal szArgs() As String)
        m_oPort = New SerialPort(szArgs(0), 19200, Parity.None, 8, StopBits.One) With {.ReadTimeout = 500}
        m_oPort.Open()
        Do
            Try
                Select Case m_oPort.ReadByte()
                    Case GNet_SOH
                        ServeFrame()
                    Case GNet_STX
                        ServeLine()
                End Select
            Catch ex As TimeoutException
                ' A silent line, or a frame cut short: wait for the next SOH or STX.
            End Try
        Loop
    End Sub

    Private Function ReadBytes(ByVal iCount As Integer) As Byte()
        Dim bData(iCount - 1) As Byte
        For i As Integer = 0 To iCount - 1
            bData(i) = CByte(m_oPort.ReadByte())
        Next
        Return bData
    End Function

    ''' <summary>CRC-16 with the reflected polynomial &amp;HA001 and preset &amp;HFFFF.</summary>
    Private Function CRC16(ByVal bData As List(Of Byte)) As Integer
        Dim iCRC As Integer = &HFFFF
        For Each bByte As Byte In bData
            iCRC = iCRC Xor bByte
            For j As Integer = 0 To 7
                If (iCRC And 1) <> 0 Then iCRC = (iCRC >> 1) Xor &HA001 Else iCRC >>= 1
            Next
        Next
        Return iCRC
    End Function

    Private Sub Reply(ByVal bFunction As Byte, ByVal bData() As Byte)
        Dim oFrame As New List(Of Byte) From {m_bAddr, bFunction, CByte(bData.Length)}
        oFrame.AddRange(bData)
        Dim iCRC As Integer = CRC16(oFrame)
        oFrame.Insert(0, GNet_SOH)
        oFrame.Add(CByte(iCRC >> 8))
        oFrame.Add(CByte(iCRC And &HFF))
        m_oPort.Write(oFrame.ToArray(), 0, oFrame.Count)
    End Sub

    Private Sub Nak(ByVal iCode As GNetPlus.GNetErrorConstants)
        Reply(GNet_NAK, New Byte() {CByte(iCode)})
    End Sub

    ''' <summary>Reads one frame after its SOH: address, function, length, data, CRC high, CRC low.</summary>
    Private Sub ServeFrame()
        Dim oFrame As New List(Of Byte)(ReadBytes(3))
        oFrame.AddRange(ReadBytes(oFrame(2)))
        Dim bCRC() As Byte = ReadBytes(2)
        If oFrame(0) <> m_bAddr Then Exit Sub
        If CRC16(oFrame) <> (CInt(bCRC(0)) << 8 Or bCRC(1)) Then
            Nak(GNetPlus.GNetErrorConstants.IDS_MF_ERR_CRC)
            Exit Sub
        End If
        Try
            Serve(oFrame(1), oFrame.GetRange(3, oFrame(2)).ToArray())
        Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentException
            Nak(GNetPlus.GNetErrorConstants.IDS_MF_ERR_PARAM)
        End Try
    End Sub

    Private Sub Serve(ByVal bFunction As Byte, ByVal bData() As Byte)
        Select Case bFunction
            Case &H0
                Reply(GNet_ACK, New Byte() {DEVICE_TYPE, PACKAGE_SIZE})
            Case &H1
                Reply(GNet_ACK, Text.Encoding.ASCII.GetBytes(VERSION & Chr(0)))
            Case &H2
                m_bAddr = bData(0)
                Reply(GNet_ACK, New Byte() {})
            Case &H7
                ' Seven BCD bytes: second, minute, hour, day of week, day, month, year in the century.
                Dim iTime(6) As Integer
                For i As Integer = 0 To 6
                    iTime(i) = (bData(i) >> 4) * 10 + (bData(i) And &HF)
                Next
                m_tsClockOffset = New Date(2000 + iTime(6), iTime(5), iTime(4), iTime(2), iTime(1), iTime(0)) - Now
                Reply(GNet_ACK, New Byte() {})
            Case &H8
                Dim dtClock As Date = Now + m_tsClockOffset
                Dim iTime() As Integer = {dtClock.Second, dtClock.Minute, dtClock.Hour, _
                    dtClock.DayOfWeek + 1, dtClock.Day, dtClock.Month, dtClock.Year Mod 100}
                Dim bTime(6) As Byte
                For i As Integer = 0 To 6
                    bTime(i) = CByte((iTime(i) \ 10) << 4 Or iTime(i) Mod 10)
                Next
                Reply(GNet_ACK, bTime)
            Case &H9
                Dim iAddr As Integer = CInt(bData(0)) << 8 Or bData(1)
                If bData(2) > PACKAGE_SIZE Then
                    Nak(GNetPlus.GNetErrorConstants.IDS_MF_ERR_PARAM)
                Else
                    Dim bRegisters(bData(2) - 1) As Byte
                    For i As Integer = 0 To bRegisters.Length - 1
                        bRegisters(i) = m_bMemory((iAddr + i) And &HFFFF)
                    Next
                    Reply(GNet_ACK, bRegisters)
                End If
            Case &HA
                Dim iAddr As Integer = CInt(bData(0)) << 8 Or bData(1)
                For i As Integer = 2 To bData.Length - 1
                    m_bMemory((iAddr + i - 2) And &HFFFF) = bData(i)
                Next
                Reply(GNet_ACK, New Byte() {})
            Case &HB
                Dim iCount As Integer = m_oRecords.Count
                Reply(GNet_ACK, New Byte() {CByte(iCount >> 24), CByte((iCount >> 16) And &HFF), _
                    CByte((iCount >> 8) And &HFF), CByte(iCount And &HFF)})
            Case &HC, &HD
                If bFunction = &HC Then m_iNextRecord = 0
                If m_iNextRecord < m_oRecords.Count Then
                    Reply(GNet_ACK, m_oRecords(m_iNextRecord))
                    m_iNextRecord += 1
                Else
                    Nak(GNetPlus.GNetErrorConstants.IDS_MF_ERR_EMPTY)
                End If
            Case &HE
                m_oErased = m_oRecords
                m_oRecords = New List(Of Byte())
                Reply(GNet_ACK, New Byte() {})
            Case &HF
                m_oRecords.Add(bData)
                Reply(GNet_ACK, New Byte() {})
            Case &H10
                m_oRecords.InsertRange(0, m_oErased)
                m_oErased = New List(Of Byte())
                Reply(GNet_ACK, New Byte() {})
            Case &H1E, &H1F
                Reply(GNet_ACK, New Byte() {})
            Case Else
                Nak(GNetPlus.GNetErrorConstants.IDS_MF_ERR_UNKNOWNCMD)
        End Select
    End Sub

    ''' <summary>Reads a GNet line after its STX, up to its CR, and writes the same line back.</summary>
    Private Sub ServeLine()
        Dim oLine As New List(Of Byte) From {GNet_STX}
        Do
            oLine.Add(CByte(m_oPort.ReadByte()))
        Loop Until oLine(oLine.Count - 1) = GNet_CR
        m_oPort.Write(oLine.ToArray(), 0, oLine.Count)
    End Sub
End Module
