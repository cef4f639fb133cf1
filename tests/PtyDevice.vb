''' <summary>
''' Plays the device at the far end of a pseudo-terminal pair made by socat; PortName is the end the
''' library opens. Every byte it reads is kept in Received. Each request (a GNetPlus frame from SOH,
''' a GNet line from STX to CR) is kept in Requests and answered with the next answer that a test
''' gave to Answer; with none left, it stays silent.
''' </summary>
Public Class PtyDevice
    Implements IDisposable

    Public ReadOnly PortName As String
    Private ReadOnly m_oAnswers As New Concurrent.ConcurrentQueue(Of Byte())
    Private ReadOnly m_szFolder As String
    Private ReadOnly m_oSocat As Process
    Private ReadOnly m_oPort As SerialPort
    Private ReadOnly m_oReader As Threading.Thread
    Private ReadOnly m_oRequests As New List(Of Byte())
    Private ReadOnly m_oReceived As New List(Of Byte)
    Private m_bStop As Boolean
    Private m_oClient As GNetPlus

    Public Sub New()
        m_szFolder = IO.Path.Combine(IO.Path.GetTempPath(), "gnetpty-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(m_szFolder)
        PortName = IO.Path.Combine(m_szFolder, "A")
        Dim szDevice As String = IO.Path.Combine(m_szFolder, "B")
        m_oSocat = Process.Start(New ProcessStartInfo("socat", _
            "pty,raw,echo=0,link=" & PortName & " pty,raw,echo=0,link=" & szDevice) With {.UseShellExecute = False})
        Dim dtLimit As Date = Now.AddSeconds(5)
        While Not (IO.File.Exists(PortName) AndAlso IO.File.Exists(szDevice)) AndAlso Now < dtLimit
            Threading.Thread.Sleep(10)
        End While
        m_oPort = New SerialPort(szDevice, 19200, Parity.None, 8, StopBits.One) With {.ReadTimeout = 50}
        m_oPort.Open()
        m_oReader = New Threading.Thread(AddressOf ReadLoop) With {.IsBackground = True}
        m_oReader.Start()
    End Sub

    ''' <summary>A GNetPlus on PortName, opened with a short GNetTimeout; Dispose closes it.</summary>
    Public Function Connect() As GNetPlus
        m_oClient = New GNetPlus With {.GNetTimeout = 300, .PortName = PortName}
        m_oClient.PortOpen = True
        Return m_oClient
    End Function

    ''' <summary>
    ''' A GNetPlus frame: SOH, address, function, length, data, then the CRC-16 (reflected
    ''' polynomial &amp;HA001, preset &amp;HFFFF) of address through data, high byte first.
    ''' </summary>
    Public Shared Function Frame(ByVal bAddr As Byte, ByVal bFunction As Byte, ParamArray bData() As Byte) As Byte()
        Dim oFrame As New List(Of Byte) From {1, bAddr, bFunction, CByte(bData.Length)}
        oFrame.AddRange(bData)
        Dim iCRC As Integer = &HFFFF
        For i As Integer = 1 To oFrame.Count - 1
            iCRC = iCRC Xor oFrame(i)
            For j As Integer = 0 To 7
                iCRC = If((iCRC And 1) <> 0, (iCRC >> 1) Xor &HA001, iCRC >> 1)
            Next
        Next
        oFrame.Add(CByte(iCRC >> 8))
        oFrame.Add(CByte(iCRC And &HFF))
        Return oFrame.ToArray()
    End Function

    Public Shared Function Ack(ByVal bAddr As Byte, ParamArray bData() As Byte) As Byte()
        Return Frame(bAddr, 6, bData)
    End Function

    Public Shared Function Nak(ByVal bAddr As Byte, ByVal bCode As Byte) As Byte()
        Return Frame(bAddr, 21, bCode)
    End Function

    ''' <summary>A GNet line: STX, the text, CR.</summary>
    Public Shared Function Line(ByVal szText As String) As Byte()
        Return Encoding.ASCII.GetBytes(Chr(2) & szText & Chr(13))
    End Function

    Public Sub Answer(ParamArray bAnswers()() As Byte)
        For Each bAnswer As Byte() In bAnswers
            m_oAnswers.Enqueue(bAnswer)
        Next
    End Sub

    Public Sub Send(ByVal bData() As Byte)
        m_oPort.Write(bData, 0, bData.Length)
    End Sub

    Public ReadOnly Property Requests() As Byte()()
        Get
            SyncLock m_oRequests
                Return m_oRequests.ToArray()
            End SyncLock
        End Get
    End Property

    ''' <summary>What the device has read so far, waiting up to a second for iCount bytes.</summary>
    Public Function Received(ByVal iCount As Integer) As Byte()
        Dim dtLimit As Date = Now.AddSeconds(1)
        While Now < dtLimit
            SyncLock m_oReceived
                If m_oReceived.Count >= iCount Then Exit While
            End SyncLock
            Threading.Thread.Sleep(5)
        End While
        SyncLock m_oReceived
            Return m_oReceived.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Pumps messages as a program does, reading InBufferCount first since Mono never raises
    ''' DataReceived, until fDone is true or two seconds pass.
    ''' </summary>
    Public Shared Function Pump(ByVal oGNet As GNetPlus, ByVal fDone As Func(Of Boolean)) As Boolean
        Dim dtLimit As Date = Now.AddSeconds(2)
        Do
            Dim iCount As Integer = oGNet.InBufferCount
            System.Windows.Forms.Application.DoEvents()
            If fDone() Then Return True
            Threading.Thread.Sleep(5)
        Loop While Now < dtLimit
        Return False
    End Function

    Private Sub ReadLoop()
        Dim oRequest As List(Of Byte) = Nothing
        While Not m_bStop
            Dim iByte As Integer
            Try
                iByte = m_oPort.ReadByte()
            Catch ex As TimeoutException
                Continue While
            Catch ex As Exception
                Exit While
            End Try
            SyncLock m_oReceived
                m_oReceived.Add(CByte(iByte))
            End SyncLock
            If oRequest Is Nothing Then
                If iByte = 1 OrElse iByte = 2 Then oRequest = New List(Of Byte) From {CByte(iByte)}
            Else
                oRequest.Add(CByte(iByte))
                If (oRequest(0) = 1 AndAlso oRequest.Count > 3 AndAlso oRequest.Count = oRequest(3) + 6) _
                        OrElse (oRequest(0) = 2 AndAlso iByte = 13) Then
                    SyncLock m_oRequests
                        m_oRequests.Add(oRequest.ToArray())
                    End SyncLock
                    oRequest = Nothing
                    Dim bAnswer() As Byte = Nothing
                    If m_oAnswers.TryDequeue(bAnswer) Then Send(bAnswer)
                End If
            End If
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_oClient IsNot Nothing Then m_oClient.PortOpen = False
        m_bStop = True
        m_oReader.Join()
        m_oPort.Close()
        If Not m_oSocat.HasExited Then m_oSocat.Kill()
        m_oSocat.WaitForExit()
        IO.Directory.Delete(m_szFolder, True)
    End Sub
End Class
