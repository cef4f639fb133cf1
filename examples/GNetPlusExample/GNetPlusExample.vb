''' <summary>
''' How a program uses GNetPlus: "GNetPlusExample PORT" opens PORT, runs each device command once
''' and prints its result, or GNetErrorCodeStr where it failed, then prints the events that arrive
''' in the next few seconds.
''' </summary>
Module GNetPlusExample
    Private WithEvents m_oGNet As GNetPlus

    Sub Main(ByVal szArgs() As String)
        ' Text input mode is set before the port opens, so the Input read in m_oGNet_OnComm can be
        ' passed to CStr and printed.
        m_oGNet = New GNetPlus With {.InputMode = GNetPlus.InputModeConstants.comInputModeText}
        ' With no argument, szArgs(0) throws before any port is opened.
        m_oGNet.PortName = szArgs(0)
        m_oGNet.PortOpen = True
        Show("PortOpen", m_oGNet.PortOpen)
        Show("Polling(1)", m_oGNet.Polling(1))
        Show("GetVersion", m_oGNet.GetVersion())
        Show("SetDateTime(Now)", m_oGNet.SetDateTime(Now))
        Dim dtClock As Date
        ' If GetDateTime fails, Show gets False instead of the unset dtClock; CObj gives both
        ' branches of If the type Object.
        Show("GetDateTime", If(m_oGNet.GetDateTime(dtClock), CObj(dtClock), False))

        Dim bWritten(299) As Byte
        For i As Integer = 0 To bWritten.Length - 1
            ' Byte i is (i * 7) And &HFF: for example, i = 40 gives 280 And 255 = 24. The pattern
            ' repeats every 256 bytes.
            bWritten(i) = CByte((i * 7) And &HFF)
        Next
        Show("SetRegister(&H100, 300 bytes)", m_oGNet.SetRegister(&H100, bWritten))
        Dim bRead(299) As Byte
        Show("GetRegister(&H100, 300 bytes)", m_oGNet.GetRegister(&H100, bRead))
        Show("  the bytes read equal the bytes written", bRead.SequenceEqual(bWritten))

        Show("AddRecord(""card 1"")", m_oGNet.AddRecord("card 1"))
        Show("AddRecord(""card 2"")", m_oGNet.AddRecord("card 2"))
        Show("GetRecordCount", m_oGNet.GetRecordCount())
        Dim szRecord As String = Nothing
        Show("GetFirstRecord", If(m_oGNet.GetFirstRecord(szRecord), szRecord, False))
        Do
            ' Resetting szRecord before each call lets the loop end once a call leaves it Nothing.
            ' Without the reset, the previous record would keep the loop running.
            szRecord = Nothing
            Show("GetNextRecord", If(m_oGNet.GetNextRecord(szRecord), szRecord, False))
        Loop While szRecord IsNot Nothing
        Show("SendGNetCMD(""abc"", True, True)", m_oGNet.SendGNetCMD("abc", True, True))

        Console.WriteLine("Waiting 20 seconds for events from the device...")
        Dim dtLimit As Date = Now.AddSeconds(20)
        While Now < dtLimit
            ' Mono never raises DataReceived: reading InBufferCount parses what is waiting.
            Dim iCount As Integer = m_oGNet.InBufferCount
            ' DoEvents and the 10 ms sleep keep polling until dtLimit, twenty seconds after the
            ' loop starts.
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        m_oGNet.PortOpen = False
    End Sub

    Private Sub Show(ByVal szStep As String, ByVal oResult As Object)
        ' A Nothing result prints as the word "Nothing".
        Dim szLine As String = szStep & ": " & CStr(If(oResult, "Nothing"))
        ' The error text is added whenever GNetErrorCode, read after the step's call has run, is
        ' not IDS_MF_ERR_OK.
        If m_oGNet.GNetErrorCode() <> GNetPlus.GNetErrorConstants.IDS_MF_ERR_OK Then
            szLine &= " (" & m_oGNet.GNetErrorCodeStr() & ")"
        End If
        Console.WriteLine(szLine)
    End Sub

    Private Sub m_oGNet_OnGNetPlus(ByVal iEvent As Integer) Handles m_oGNet.OnGNetPlus
        Console.WriteLine("OnGNetPlus: " & iEvent)
    End Sub

    Private Sub m_oGNet_OnGNetEvent(ByVal szEvent As String) Handles m_oGNet.OnGNetEvent
        Console.WriteLine("OnGNetEvent: " & szEvent)
    End Sub

    Private Sub m_oGNet_OnComm() Handles m_oGNet.OnComm
        Console.WriteLine("OnComm: " & m_oGNet.CommEvent.ToString() & " " & CStr(If(m_oGNet.Input, "")))
    End Sub
End Module
