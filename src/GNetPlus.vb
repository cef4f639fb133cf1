Imports System.Text
Imports System.Threading
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices
''' <summary>
''' DebuggerNonUserCode marks the whole class as non-user code, so with Just My Code enabled the
''' debugger steps over its members and does not stop inside them.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Public Class GNetPlus
#Region "Private Constants"
    ''' <summary>
    ''' Fallback chunk size for register transfers: GNetPlusBufferSize reverts to it for values
    ''' outside 1 to 255, and Polling stores it as the device maximum when the device reports 0 or
    ''' replies with too little data.
    ''' </summary>
    Private Const GNETPLUS_DEFAULT_PACKAGE_SIZE = 128

    Private Const GNet_SOH As Byte = 1 'GNet and GNetPlus Start Character
    Private Const GNet_STX As Byte = 2 'GNet Command 
    Private Const GNet_CR As Byte = 13 'GNet End Character
    Private Const GNet_ACK As Byte = 6 'GNet ACK
    Private Const GNet_NAK As Byte = 21 'GNet NAK
    Private Const GNet_EVN As Byte = 18 'GNetPlus Asynchronous Event Notify

    ''' <summary>
    ''' Offsets into a received frame as stored in GNetBuffer, which holds it without the leading
    ''' SOH: address, function, length byte, then data. Query builds its outgoing frame with SOH
    ''' still at index 0, so it writes each field at these offsets plus one.
    ''' </summary>
    Private Const GNETPACKAGE_ADDR As Integer = 0
    Private Const GNETPACKAGE_FUNCTION As Integer = 1
    Private Const GNETPACKAGE_LENGTH As Integer = 2
    Private Const GNETPACKAGE_DATA As Integer = 3
    ''' <summary>
    ''' Example: a frame with 2 data bytes is 7 bytes long once SOH is removed, and OnDataReceive
    ''' treats it as complete as soon as that many bytes have been collected.
    ''' </summary>
    Private Const GNETPACKAGE_NODATASIZE As Integer = 5 'Addr + Function + Len + CRC16(2Bytes)

    ''' <summary>
    ''' Order of the seven bytes in the time block used by GetDateTime and SetDateTime. Each byte
    ''' holds its value as two hex digits that are read as decimal, so &amp;H45 stands for 45.
    ''' </summary>
    Private Const GNETTIME_SECOND As Integer = 0
    Private Const GNETTIME_MINUTE As Integer = 1
    Private Const GNETTIME_HOUR As Integer = 2
    Private Const GNETTIME_DAYOFWEEK As Integer = 3
    Private Const GNETTIME_DAY As Integer = 4
    Private Const GNETTIME_MONTH As Integer = 5
    Private Const GNETTIME_YEAR As Integer = 6
#End Region

#Region "Enumuerates constants"
    '//////////////////////////////////////////////////////////////////////////////////////////////
    '// Enumerates Constants Definition
    '// Mifare Function Errors.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Enum GNetErrorConstants As Integer
        ''' <summary>
        ''' Members without an explicit value take the previous value plus one, so CRCNZ is 1, CRC
        ''' is 2 and EMPTY is 3. Query casts the data of a NAK reply straight into this type, so
        ''' inserting or reordering members changes the text GNetErrorCodeStr gives for a device
        ''' code.
        ''' </summary>
        IDS_MF_ERR_OK = 0

        IDS_MF_ERR_CRCNZ
        IDS_MF_ERR_CRC
        IDS_MF_ERR_EMPTY
        IDS_MF_ERR_AUTH
        IDS_MF_ERR_PTY
        IDS_MF_ERR_CODE
        IDS_MF_ERR_UNKNOWN

        IDS_MF_ERR_SERNR
        IDS_MF_ERR_KEY
        IDS_MF_ERR_NOAUTH
        IDS_MF_ERR_BITCOUNT
        IDS_MF_ERR_BYTECOUNT
        IDS_MF_ERR_IDLE
        IDS_MF_ERR_TRANSFER
        IDS_MF_ERR_WRITE
        IDS_MF_ERR_INCR
        IDS_MF_ERR_DECR
        IDS_MF_ERR_READ
        IDS_MF_ERR_ORVERFLOW
        IDS_MF_ERR_POLLING
        IDS_MF_ERR_FRAMING
        IDS_MF_ERR_ACCESS
        IDS_MF_ERR_UNKNOWNCMD
        IDS_MF_ERR_COLLISION
        IDS_MF_ERR_INIT
        IDS_MF_ERR_INTERFACE
        IDS_MF_ERR_TIMEOUT
        IDS_MF_ERR_NOBIT
        IDS_MF_ERR_MFUNKNOWN
        IDS_MF_ERR_QUIT
        IDS_MF_ERR_NOTAG
        IDS_MF_ERR_CHKFAILED
        IDS_MF_ERR_COMP
        IDS_MF_ERR_RXBUFOVER
        IDS_MF_ERR_SENDNR
        IDS_MF_ERR_TXBUFOVER
        IDS_MF_ERR_BAUDRATE
        IDS_MF_ERR_BAUD_REQ
        IDS_MF_ERR_PARAM
        IDS_MF_ERR_BREAK

        IDS_MF_ERR_NY_IMP
        IDS_MF_ERR_NORC500
        IDS_MF_ERR_RC500NOTAUTH
        IDS_MF_ERR_DESMODE
        IDS_MF_ERR_HOSTAUTH
        IDS_MF_ERR_LOADMODE
        IDS_MF_ERR_DESKEY
        IDS_MF_ERR_KEYLOAD
        IDS_MF_ERR_FIFOBUF
        IDS_MF_ERR_ADDRESS
        IDS_MF_ERR_DES_KEYLOAD
        IDS_MF_ERR_SEL_CNT
        IDS_MF_ERR_TESTMODE
        IDS_MF_ERR_TEST
        IDS_MF_ERR_TIMEOUTCOUNT
        IDS_MF_ERR_CMDABORT
        IDS_MF_ERR_INVALID_BASE
        IDS_MF_ERR_RC500_RESET

        IDS_MF_ERR_WRONG_VALUE
        IDS_MF_ERR_VALUE

        IDS_MF_ERR_SAK

        ''' <summary>
        ''' An explicit value restarts the count: CRC_ERROR below becomes &amp;HE7, and OUTOFRANGE
        ''' and UNKNOWN_ERROR become &amp;HEE and &amp;HEF.
        ''' </summary>
        IDS_MF_ERR_DENY = &HE0
        IDS_MF_ERR_ILLEGAL = &HE4
        IDS_MF_ERR_OVERRUN = &HE6
        IDS_MF_ERR_CRC_ERROR
        IDS_MF_ERR_OUTOFMEM = &HED
        IDS_MF_ERR_OUTOFRANGE
        IDS_MF_ERR_UNKNOWN_ERROR

        ''' <summary>
        ''' Codes from &amp;H200 are assigned by this class for local failures and continue upward
        ''' from there: PORTCLOSE is &amp;H201, TIMEOUT &amp;H202, and so on up to USERCANCEL at
        ''' &amp;H207.
        ''' </summary>
        IDS_GNET_ERR_UNKNOWN = &H200
        IDS_GNET_ERR_PORTCLOSE
        IDS_GNET_ERR_TIMEOUT
        IDS_GNET_ERR_LOSTBYTE
        IDS_GNET_ERR_OUTOFSIZE
        IDS_GNET_ERR_GNETCHKERR
        IDS_GNET_ERR_WAITCMDDONE
        IDS_GNET_ERR_USERCANCEL
    End Enum

    '////////////////////////////////////////////////////////////////////////////////////////
    '// General Constants
    '////////////////////////////////////////////////////////////////////////////////////////
    Public Enum GNetDataTypeConstants
        gnetByte = 0
        gnetByteArray = 1
        gnetString = 2
    End Enum

#End Region

#Region "Type Data Structure"
    ''' <summary>
    ''' Last packet completed by OnDataReceive for one protocol. bReceived is set when a frame or
    ''' line ends. bCheckSum carries the CRC or checksum verdict; for GNet, SendGNetCMD first loads
    ''' it with whether a checksum is expected. oPackage holds the bytes without the start mark.
    ''' </summary>
    Private Structure t_GNetPackage
        Dim bReceived As Boolean
        Dim bCheckSum As Boolean
        Dim oPackage As GNetBuffer
    End Structure

    ''' <summary>
    ''' Bit flags for commands in flight. Each _Mask is the bitwise complement of its flag (Not 1 is
    ''' -2), so And-ing with it clears just that bit and leaves the other command's bit alone.
    ''' </summary>
    Private Enum GNetCMDModeConstants
        GNetCMD_None = 0
        GNetCMD_GNetPlus = &H1
        GNetCMD_GNetPlus_Mask = Not GNetCMD_GNetPlus
        GNetCMD_GNet = &H2
        GNetCMD_GNet_Mask = Not GNetCMD_GNet
    End Enum

#End Region

#Region "Custom Data Class"
    ''' <summary>
    ''' Growable byte queue. The live bytes are Buffer(m_iLBound) through Buffer(m_iUBound); Append
    ''' writes after the upper bound, Take removes from the lower bound and CopyTo reads without
    ''' removing. The empty state is LBound 0 and UBound -1, and Take, DumpBuffer and Clear restore
    ''' it when the queue drains.
    ''' </summary>
    Private Class ByteBuffer
        Public Buffer() As Byte
        Private m_iLBound As Integer = 0
        Private m_iUBound As Integer = -1
        ''' <summary>
        ''' Set by CopyTo and by GNetBuffer.GNetCopyTo when fewer bytes were present than requested;
        ''' it reflects only the most recent such copy on this instance.
        ''' </summary>
        Friend m_bLostByte As Boolean = False
        ''' <summary>
        ''' Shared by all instances for the string overloads. ASCIIEncoding turns characters above
        ''' 127 into '?' when encoding and bytes above 127 into '?' when decoding.
        ''' </summary>
        Friend Shared m_oEncode As New ASCIIEncoding

        Friend ReadOnly Property LostByte() As Boolean
            Get
                Return m_bLostByte
            End Get
        End Property

        Friend ReadOnly Property UBound() As Integer
            Get
                Return m_iUBound
            End Get
        End Property

        Friend ReadOnly Property LBound() As Integer
            Get
                Return m_iLBound
            End Get
        End Property

        Public Sub New()
            ' The bound is the highest index, so the initial array holds 65 bytes.
            Buffer = New Byte(64) {}
        End Sub

        Public Sub Clear()
            m_iLBound = 0
            m_iUBound = -1
        End Sub

        Public Function GetSize() As Integer
            If Buffer Is Nothing Then
                Return 0
            Else
                Return m_iUBound - m_iLBound + 1
            End If
        End Function

        ''' <summary>
        ''' Makes the queue hold exactly iSize zero bytes, ready to be filled in place through
        ''' Buffer. A smaller request clears and reuses the array. A larger one allocates a
        ''' rounded-up array: e.g. iSize 300 gives (300 + 383) And &amp;HFFFFFF00 = 512 as the upper
        ''' bound, so 513 bytes. A size of 0 leaves the queue empty.
        ''' </summary>
        Public Sub AllocMem(ByVal iSize As Integer)
            Try
                If iSize < Buffer.Length Then
                    Array.Clear(Buffer, 0, Buffer.Length)
                    m_iLBound = 0
                    m_iUBound = iSize - 1
                Else
                    Buffer = New Byte((iSize + 255 + 128) And &HFFFFFF00) {}
                    m_iLBound = 0
                    m_iUBound = iSize - 1
                End If
            Catch ex As Exception
                ' If the allocation throws, the queue is left empty and the exception does not
                ' reach the caller.
                m_iLBound = 0
                m_iUBound = -1
            End Try
        End Sub

        Public Sub FreeMem()
            ' GetSize checks for this Nothing and reports 0.
            Buffer = Nothing
            m_iLBound = 0
            m_iUBound = -1
        End Sub

        ''' <summary>
        ''' Drops iSize bytes from the front without copying them. With 10 bytes at 0..9,
        ''' DumpBuffer(4) leaves 6 bytes starting at index 4; dropping past the end, as with
        ''' DumpBuffer(12), resets the queue to empty.
        ''' </summary>
        Public Sub DumpBuffer(ByVal iSize As Integer)
            m_iLBound += iSize
            If m_iLBound > m_iUBound Then
                m_iLBound = 0
                m_iUBound = -1
            End If
        End Sub

        ''' <summary>
        ''' Makes room for iNewSize, which is the upper bound plus one that Append is about to
        ''' reach. Adding m_iLBound to the test counts consumed space at the front against capacity.
        ''' When iNewSize alone fits, the live bytes move down to index 0; otherwise a larger
        ''' rounded array is made. Example: a 65-byte array with bytes at 40..59 and 10 more to
        ''' append gives iNewSize 70. 110 passes the test, 70 does not fit, so a new array with
        ''' upper bound (70 + 383) And &amp;HFFFFFF00 = 256 is made, and the 20 bytes land at 0..19.
        ''' </summary>
        Public Sub ResizeBuffer(ByVal iNewSize As Integer)
            If (m_iLBound + iNewSize) >= Buffer.Length Then
                Dim iSize As Integer = GetSize()
                If iNewSize < Buffer.Length Then
                    ' Array.Copy within one array behaves as if the source were copied out first,
                    ' so overlapping ranges move intact.
                    Array.Copy(Buffer, m_iLBound, Buffer, 0, iSize)
                    m_iLBound = 0
                    m_iUBound = iSize - 1
                Else
                    Dim bTemp() As Byte

                    Try
                        ReDim bTemp(iSize)
                        Array.Copy(Buffer, m_iLBound, bTemp, 0, iSize)
                        Buffer = New Byte((iNewSize + 255 + 128) And &HFFFFFF00) {}
                        Array.Copy(bTemp, 0, Buffer, 0, iSize)
                        m_iLBound = 0
                        m_iUBound = iSize - 1
                    Catch ex As Exception
                        m_iLBound = 0
                        m_iUBound = -1
                    End Try
                    bTemp = Nothing
                End If
            End If
        End Sub

        Public Sub Append(ByRef Value As String)
            Dim bTemp() As Byte = m_oEncode.GetBytes(Value)

            Append(bTemp, 0, bTemp.Length)
        End Sub

        Public Sub Append(ByRef Value As Byte)
            Dim bBuf(0) As Byte

            bBuf(0) = Value
            Append(bBuf, 0, 1)
        End Sub

        Public Sub Append(ByRef Value() As Byte)
            Append(Value, 0, Value.Length)
        End Sub

        Public Sub Append(ByRef Value() As Byte, ByVal iStart As Integer)
            ' Passing the full array length relies on the three-argument form below to cut it to
            ' Value.Length - iStart.
            Append(Value, iStart, Value.Length)
        End Sub

        Public Sub Append(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer)
            Dim iSize As Integer

            ' A request that runs past the end of Value is cut at the array's end: iStart 3 and
            ' iLength 10 on a 5-byte array append 2 bytes.
            If iStart + iLength > Value.Length Then
                iSize = Value.Length - iStart
            Else
                iSize = iLength
            End If

            ' ResizeBuffer may move the live bytes to index 0, so m_iUBound is read again after it
            ' to find the copy target.
            ResizeBuffer(m_iUBound + iSize + 1)
            Array.Copy(Value, iStart, Buffer, m_iUBound + 1, iSize)
            m_iUBound += iSize
        End Sub

        ''' <summary>
        ''' Removes everything and decodes it as ASCII. An empty queue leaves Value Nothing and
        ''' returns the function's default, False.
        ''' </summary>
        Public Function Take(ByRef Value As String) As Boolean
            Dim iSize As Integer = GetSize()

            Value = Nothing
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If Take(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Removes at most iTakeSize bytes; a size of zero or less returns False with Value
        ''' Nothing.
        ''' </summary>
        Public Function Take(ByRef Value As String, _
       ByVal iTakeSize As Integer) As Boolean
            Dim iSize As Integer = GetSize()
            Dim bRet As Boolean = False

            Value = Nothing
            If iTakeSize < iSize Then
                iSize = iTakeSize
            End If
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If Take(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' On an empty queue Value becomes 0 and the result is False.
        ''' </summary>
        Public Function Take(ByRef Value As Byte) As Boolean
            Dim bTemp(0) As Byte
            Dim bRet As Boolean

            bRet = Take(bTemp, 0, 1)
            Value = bTemp(0)
            Return bRet
        End Function


        ''' <summary>
        ''' An iLength of -1 means as much as fits: the whole array, or the whole queue when Value
        ''' is Nothing.
        ''' </summary>
        Public Function Take(ByRef Value() As Byte) As Boolean
            Return Take(Value, 0, -1)
        End Function

        Public Function Take(ByRef Value() As Byte, _
          ByVal iStart As Integer) As Boolean
            Return Take(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Removes iLength bytes into Value at iStart, or removes nothing at all. A Nothing array
        ''' is created at the queue's size; a given array's length caps iStart + iLength. The target
        ''' range is zeroed first. If the queue holds fewer bytes than asked, nothing is consumed
        ''' and False is returned: with 3 bytes queued and an 8-byte array passed, iLength becomes
        ''' 8, the test fails, and the array is left as 8 zeros.
        ''' </summary>
        Public Function Take(ByRef Value() As Byte, _
         ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iSize As Integer = 0
            Dim bRet As Boolean = False

            If Value Is Nothing Then
                iSize = GetSize()
                If iSize > 0 Then ReDim Value(iSize - 1)
            Else
                iSize = Value.Length
            End If
            If iLength = -1 Then iLength = iSize
            ' An iStart beyond the array makes iLength negative, which is treated like zero:
            ' nothing is cleared and False is returned.
            If (iStart + iLength) > iSize Then
                iLength = iSize - iStart
            End If
            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                If (m_iLBound + iLength - 1) <= m_iUBound Then
                    Array.Copy(Buffer, m_iLBound, Value, iStart, iLength)
                    m_iLBound += iLength
                    ' Draining the last byte resets the queue to index 0, so later appends reuse
                    ' the array from the start.
                    If m_iLBound > m_iUBound Then
                        m_iLBound = 0
                        m_iUBound = -1
                    End If
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Follows the same sizing rules as Take but leaves the queue unchanged, so the same bytes
        ''' can be read again.
        ''' </summary>
        Public Function CopyTo(ByRef Value As String) As Boolean
            Dim iSize As Integer = GetSize()

            Value = Nothing
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If CopyTo(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function CopyTo(ByRef Value As String, _
        ByVal iCopySize As Integer) As Boolean
            Dim iSize As Integer = GetSize()
            Dim bRet As Boolean = False

            Value = Nothing
            If iCopySize < iSize Then
                iSize = iCopySize
            End If
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If CopyTo(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        Public Function CopyTo(ByRef Value As Byte) As Boolean
            Dim bTemp(0) As Byte
            Dim bRet As Boolean

            bRet = CopyTo(bTemp, 0, 1)
            Value = bTemp(0)
            Return bRet
        End Function

        ''' <summary>
        ''' BitConverter uses the machine's byte order, little-endian on x86 and x64, so the first
        ''' queued byte becomes the low byte of the Short. The Integer and Long forms below work the
        ''' same way.
        ''' </summary>
        Public Function CopyTo(ByRef Value As Short) As Boolean
            Dim bTemp(1) As Byte
            Dim bRet As Boolean

            bRet = CopyTo(bTemp, 0, 2)
            Value = BitConverter.ToInt16(bTemp, 0)
            Return bRet
        End Function

        Public Function CopyTo(ByRef Value As Integer) As Boolean
            Dim bTemp(3) As Byte
            Dim bRet As Boolean

            bRet = CopyTo(bTemp, 0, 4)
            Value = BitConverter.ToInt32(bTemp, 0)
            Return bRet
        End Function

        Public Function CopyTo(ByRef Value As Long) As Boolean
            Dim bTemp(7) As Byte
            Dim bRet As Boolean

            bRet = CopyTo(bTemp, 0, 8)
            Value = BitConverter.ToInt64(bTemp, 0)
            Return bRet
        End Function

        Public Function CopyTo(ByRef Value() As Byte) As Boolean
            Return CopyTo(Value, 0, -1)
        End Function

        Public Function CopyTo(ByRef Value() As Byte, _
        ByVal iStart As Integer) As Boolean
            Return CopyTo(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Copies without consuming. Unlike Take, a shortfall is not all-or-nothing: whatever is
        ''' queued goes to the start of the target range, the rest stays zero, m_bLostByte is set
        ''' and False is returned. Example: asking for 4 bytes when 3 are queued copies the 3 and
        ''' leaves the fourth at 0.
        ''' </summary>
        Public Function CopyTo(ByRef Value() As Byte, _
     ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iSize As Integer = 0
            Dim bRet As Boolean = False

            If Value Is Nothing Then
                iSize = GetSize()
                If iSize > 0 Then ReDim Value(iSize - 1)
            Else
                iSize = Value.Length
            End If
            If iLength = -1 Then iLength = iSize
            If (iStart + iLength) > iSize Then
                iLength = iSize - iStart
            End If
            ' The flag starts out set and is cleared only by a full copy or by a request for zero
            ' bytes, so a negative length also leaves it set.
            m_bLostByte = True
            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                If (m_iLBound + iLength - 1) <= m_iUBound Then
                    Array.Copy(Buffer, m_iLBound, Value, iStart, iLength)
                    m_bLostByte = False
                    bRet = True
                ElseIf m_iUBound >= m_iLBound Then
                    Array.Copy(Buffer, m_iLBound, Value, iStart, (m_iUBound - m_iLBound + 1))
                End If
            ElseIf iLength = 0 Then
                m_bLostByte = False
                bRet = True
            End If
            Return bRet
        End Function
    End Class

    ''' <summary>
    ''' Frame buffer holding one binary frame without its SOH, filled from index 0 by Clear followed
    ''' by Append. The GNet methods read the data field at fixed offset 3 rather than from LBound.
    ''' They take the data size to be the whole frame minus the five bytes of address, function,
    ''' length and the two CRC bytes.
    ''' </summary>
    Private Class GNetBuffer
        Inherits ByteBuffer

        Public Function GNetCopyTo(ByRef Value As String) As Boolean
            Dim iSize As Integer
            Dim bRet As Boolean

            iSize = GetSize()
            ' Frames of five bytes or fewer keep their full size here, and the copy below then
            ' fails because the data field is empty.
            If iSize > GNETPACKAGE_NODATASIZE Then iSize -= GNETPACKAGE_NODATASIZE
            Value = Nothing
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If GNetCopyTo(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        Public Function GNetCopyTo(ByRef Value As String, _
                ByVal iCopySize As Integer) As Boolean
            Dim iSize As Integer = GetSize()
            Dim bRet As Boolean = False

            Value = Nothing
            If iCopySize < iSize Then
                iSize = iCopySize
            End If
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If GNetCopyTo(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        Public Function GNetCopyTo(ByRef Value As Byte) As Boolean
            Dim bTemp(0) As Byte
            Dim bRet As Boolean

            bRet = GNetCopyTo(bTemp, 0, 1)
            Value = bTemp(0)
            Return bRet
        End Function

        Public Function GNetCopyTo(ByRef Value As Short) As Boolean
            Dim bTemp(1) As Byte
            Dim bRet As Boolean

            bRet = GNetCopyTo(bTemp, 0, 2)
            Value = BitConverter.ToInt16(bTemp, 0)
            Return bRet
        End Function

        Public Function GNetCopyTo(ByRef Value As Integer) As Boolean
            Dim bTemp(3) As Byte
            Dim bRet As Boolean

            bRet = GNetCopyTo(bTemp, 0, 4)
            Value = BitConverter.ToInt32(bTemp, 0)
            Return bRet
        End Function

        Public Function GNetCopyTo(ByRef Value As Long) As Boolean
            Dim bTemp(7) As Byte
            Dim bRet As Boolean

            bRet = GNetCopyTo(bTemp, 0, 8)
            Value = BitConverter.ToInt64(bTemp, 0)
            Return bRet
        End Function

        Public Function GNetCopyTo(ByRef Value() As Byte) As Boolean
            Return GNetCopyTo(Value, 0, -1)
        End Function

        Public Function GNetCopyTo(ByRef Value() As Byte, _
          ByVal iStart As Integer) As Boolean
            Return GNetCopyTo(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Copies from the frame's data field, using the same rules as ByteBuffer.CopyTo for a
        ''' Nothing array, a -1 length and clamping, and the same partial copy with LostByte set on
        ''' a shortfall.
        ''' </summary>
        Public Function GNetCopyTo(ByRef Value() As Byte, _
                 ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iSize As Integer = 0
            Dim bRet As Boolean = False

            If Value Is Nothing Then
                iSize = GetSize()
                If iSize > GNETPACKAGE_NODATASIZE Then iSize -= GNETPACKAGE_NODATASIZE
                If iSize > 0 Then ReDim Value(iSize - 1)
            Else
                iSize = Value.Length
            End If
            If iLength = -1 Then iLength = iSize
            If (iStart + iLength) > iSize Then
                iLength = iSize - iStart
            End If
            m_bLostByte = True
            If iLength > 0 Then
                Dim iUBound As Integer
                Array.Clear(Value, iStart, iLength)
                iUBound = UBound
                ' A complete frame's UBound is its data length + 4, so this test passes exactly
                ' when iLength is at most the data length. Example: 4 data bytes give a 9-byte
                ' frame with UBound 8. Asking for 4 copies them all; asking for 6 fails the test,
                ' and the fallback copies what is there.
                If (GNETPACKAGE_DATA + iLength) < iUBound Then
                    Array.Copy(Buffer, GNETPACKAGE_DATA, Value, iStart, iLength)
                    m_bLostByte = False
                    bRet = True
                ElseIf iUBound >= 5 Then
                    ' iUBound - GNETPACKAGE_DATA - 1 equals the data length of a complete frame,
                    ' so all the data present is copied: 8 - 3 - 1 = 4 in the example above.
                    Array.Copy(Buffer, GNETPACKAGE_DATA, Value, iStart, (iUBound - GNETPACKAGE_DATA - 1))
                End If
            ElseIf iLength = 0 Then
                m_bLostByte = False
                bRet = True
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' Copies like GNetCopyTo, then reverses the copied range, turning big-endian device data
        ''' into the machine order that BitConverter expects. The number of bytes reversed is the
        ''' frame's length byte minus iStart, not iLength. Example: length byte 4 with data 00 00 01
        ''' 2C becomes 2C 01 00 00, which ToInt32 reads as 300.
        ''' </summary>
        Public Function GNetRevCopyTo(ByRef Value() As Byte, ByVal iStart As Integer, _
           ByVal iLength As Integer) As Boolean
            Dim iSize As Integer
            Dim bRet As Boolean = False
            bRet = GNetCopyTo(Value, iStart, iLength)
            iSize = Buffer(GNETPACKAGE_LENGTH) - iStart
            If iSize > 1 Then
                Array.Reverse(Value, iStart, iSize)
            End If
            Return bRet
        End Function

        ''' <summary>
        ''' The string and typed forms mirror the GNetCopyTo overloads, each routed through the
        ''' reversing copy above.
        ''' </summary>
        Public Function GNetRevCopyTo(ByRef Value As String) As Boolean
            Dim iSize As Integer
            Dim bRet As Boolean

            iSize = GetSize()
            If iSize > GNETPACKAGE_NODATASIZE Then iSize -= GNETPACKAGE_NODATASIZE
            Value = Nothing
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If GNetRevCopyTo(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        Public Function GNetRevCopyTo(ByRef Value As String, _
                ByVal iCopySize As Integer) As Boolean
            Dim iSize As Integer = GetSize()
            Dim bRet As Boolean = False

            Value = Nothing
            If iCopySize < iSize Then
                iSize = iCopySize
            End If
            If iSize > 0 Then
                Dim bTemp(iSize - 1) As Byte

                If GNetRevCopyTo(bTemp, 0, iSize) Then
                    Value = m_oEncode.GetString(bTemp, 0, iSize)
                    bRet = True
                End If
            End If
            Return bRet
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Byte) As Boolean
            Dim bTemp(0) As Byte
            Dim bRet As Boolean

            bRet = GNetRevCopyTo(bTemp, 0, 1)
            Value = bTemp(0)
            Return bRet
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Short) As Boolean
            Dim bTemp(1) As Byte
            Dim bRet As Boolean

            bRet = GNetRevCopyTo(bTemp, 0, 2)
            Value = BitConverter.ToInt16(bTemp, 0)
            Return bRet
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Integer) As Boolean
            Dim bTemp(3) As Byte
            Dim bRet As Boolean

            bRet = GNetRevCopyTo(bTemp, 0, 4)
            Value = BitConverter.ToInt32(bTemp, 0)
            Return bRet
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Long) As Boolean
            Dim bTemp(7) As Byte
            Dim bRet As Boolean

            bRet = GNetRevCopyTo(bTemp, 0, 8)
            Value = BitConverter.ToInt64(bTemp, 0)
            Return bRet
        End Function

        Public Function GNetRevCopyTo(ByRef Value() As Byte) As Boolean
            Return GNetRevCopyTo(Value, 0, -1)
        End Function

        Public Function GNetRevCopyTo(ByRef Value() As Byte, _
            ByVal iStart As Integer) As Boolean
            Return GNetRevCopyTo(Value, iStart, -1)
        End Function


    End Class
#End Region

    ''' <summary>
    ''' Hidden form used only as a target for marshalled calls. Its handle is created on the
    ''' constructing thread, and PostMessage uses BeginInvoke, so WndProc later runs on that thread
    ''' whatever thread made the call. That thread must run a message loop for anything to arrive.
    ''' </summary>
    Private Class MessageWindow
        Inherits System.Windows.Forms.Form
        Private Delegate Sub WndProcDelegate(ByRef oMsg As Message)
        ''' <summary>
        ''' AddressOf on the overridable WndProc binds to the most derived override, so for a
        ''' clsWinMsg instance the delegate runs clsWinMsg.WndProc.
        ''' </summary>
        Private m_oWndProcDelegate As New WndProcDelegate(AddressOf Me.WndProc)
        Private m_hWnd As Integer

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Protected Overrides Sub WndProc(ByRef oMsg As System.Windows.Forms.Message)
            Try
                MyBase.WndProc(oMsg)
            Catch ex As Exception

            End Try
        End Sub
        Public Sub New()
            With Me
                .Capture = True
                .Capture = False
                ' Reading Handle creates the window now, on this thread. BeginInvoke needs an
                ' existing handle, and the handle ties later calls to this thread.
                m_hWnd = .Handle.ToInt32
            End With
        End Sub

        Public ReadOnly Property HWnd() As Integer
            Get
                HWnd = m_hWnd
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub PostMessage(ByRef oMsg As Message)
            ' Returns at once; WndProc receives the message when the owning thread next processes
            ' its queue.
            BeginInvoke(m_oWndProcDelegate, oMsg)
        End Sub
    End Class

    ''' <summary>
    ''' One enumerated port. iPortNumber is the number after 'COM', or 0 when the name has another
    ''' form. szClass is the label that NumOfPorts derives and NumOfPorts(PortFilter) matches
    ''' against.
    ''' </summary>
    Private Class clsPortInfo
        Public iPortNumber As Integer
        Public szPortName As String
        Public szMFG As String
        Public szClass As String
        Public szHardwareID As String
    End Class

#Region "Windows Message Receive"
    ''' <summary>
    ''' Window procedure for the hidden form. It decodes serial-port arrival and removal broadcasts
    ''' into DeviceChange, then hands every message, including the component's own posted ones, to
    ''' WindowProc.
    ''' </summary>
    Private Class clsWinMsg
        Inherits MessageWindow

        Public Event WindowProc(ByRef oMsg As System.Windows.Forms.Message)
        Public Event DeviceChange(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)
        ''' <summary>
        ''' Private message numbers above WM_USER. WM_GNET_EVENT carries a CommEventConstants code
        ''' in WParam; WM_GNET_POST_EVENT carries a GCHandle to a clsPostEvent in LParam.
        ''' </summary>
        Public Const WM_USER = &H400
        Public Const WM_GNET_EVENT = WM_USER + 1
        Public Const WM_GNET_POST_EVENT = WM_USER + 2
        Private Const WM_DEVICECHANGE = &H219

        Private Const DBT_DEVTYP_OEM = &H0                  ' oem-defined device type
        Private Const DBT_DEVTYP_DEVNODE = &H1              ' devnode number
        Private Const DBT_DEVTYP_VOLUME = &H2               ' logical volume
        Private Const DBT_DEVTYP_PORT = &H3                 ' serial, parallel
        Private Const DBT_DEVTYP_NET = &H4

        Private Const DBT_DEVICEARRIVAL = &H8000         ' system detected a new device
        Private Const DBT_DEVICEQUERYREMOVE = &H8001    ' wants to remove, may fail
        Private Const DBT_DEVICEQUERYREMOVEFAILED = &H8002  ' removal aborted
        Private Const DBT_DEVICEREMOVEPENDING = &H8003  ' about to remove, still avail.
        Private Const DBT_DEVICEREMOVECOMPLETE = &H8004  ' device is gone
        Private Const DBT_DEVICETYPESPECIFIC = &H8005   ' type specific event

        Public Enum DeviceChangeConstants As Integer
            DBT_DEVICEARRIVAL = &H8000
            DBT_DEVICEREMOVECOMPLETE = &H8004
        End Enum

        ''' <summary>
        ''' Managed view of the port broadcast: three Int32 header fields, 12 bytes in all, followed
        ''' by the name stored inline and marshalled as a string of up to 32 characters.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
     Private Structure DEV_BROADCAST_PORT
            Dim DBCP_Size As Int32
            Dim DBCP_DeviceType As Int32
            Dim DBCP_Reserved As Int32
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
                   Dim DBCP_Names As String
        End Structure

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
     Protected Overrides Sub WndProc(ByRef oMsg As System.Windows.Forms.Message)
            ' Default used when PtrToStructure yields Nothing, so the device-type test below reads
            ' zero and nothing is raised.
            Dim oDevPortChange As DEV_BROADCAST_PORT = Nothing
            Dim szPort As String = Nothing
            Dim oDevPort As DEV_BROADCAST_PORT

            If oMsg.Msg = WM_DEVICECHANGE Then
                Select Case oMsg.WParam.ToInt32
                    Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE
                        ' LParam is read as a port broadcast before the device type is known; only
                        ' the DBT_DEVTYP_PORT check below decides whether the fields mean
                        ' anything.
                        Dim oStruct As Object = Marshal.PtrToStructure(oMsg.LParam, _
                                GetType(DEV_BROADCAST_PORT))
                        oDevPort = If(oStruct Is Nothing, oDevPortChange, _
                                CType(oStruct, DEV_BROADCAST_PORT))
                        If oDevPort.DBCP_DeviceType = DBT_DEVTYP_PORT Then
                            ' The name is taken only when the reported size exceeds 14 bytes;
                            ' otherwise szPort stays Nothing in the raised event.
                            If oDevPort.DBCP_Size > 14 Then
                                szPort = oDevPort.DBCP_Names
                            End If
                            ' Only arrival and remove-complete reach this point, so Case Else is
                            ' the removal.
                            Select Case oMsg.WParam.ToInt32
                                Case DBT_DEVICEARRIVAL
                                    RaiseEvent DeviceChange(szPort, DeviceChangeConstants.DBT_DEVICEARRIVAL)

                                Case Else
                                    RaiseEvent DeviceChange(szPort, DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE)
                            End Select
                        End If
                End Select
            End If

            RaiseEvent WindowProc(oMsg)
            ' The component's own messages stop here after WindowProc has seen them. All other
            ' messages, including WM_DEVICECHANGE, continue to default form processing.
            If (oMsg.Msg <> WM_GNET_EVENT) AndAlso (oMsg.Msg <> WM_GNET_POST_EVENT) Then
                MyBase.WndProc(oMsg)
            End If
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Immutable carrier for an event deferred through PostEvent: which public event to raise, plus
    ''' an integer and a string argument.
    ''' </summary>
    Private Class clsPostEvent
        Public Enum PostEventConstants
            OnNothing = 0
            OnPortEvent
            OnCommEvent
            OnGNetPlusEvent
            OnGNetEvent
        End Enum

        Private m_iPostEvent As PostEventConstants = PostEventConstants.OnNothing
        Private m_iEventParam As Integer
        Private m_szEventParam As String = Nothing
        Public Sub New(ByVal iPostEvent As PostEventConstants, ByVal iEventParam As Integer, _
               ByRef szEventParam As String)
            m_iPostEvent = iPostEvent
            m_iEventParam = iEventParam
            m_szEventParam = szEventParam
        End Sub

        Public ReadOnly Property PostEvent() As PostEventConstants
            Get
                PostEvent = m_iPostEvent
            End Get
        End Property

        Public ReadOnly Property EventParam() As Integer
            Get
                EventParam = m_iEventParam
            End Get
        End Property

        Public ReadOnly Property EventParamEx() As String
            Get
                EventParamEx = m_szEventParam
            End Get
        End Property
    End Class


#Region "Public Enumerates Constants"
    '//////////////////////////////////////////////////////////////////////////////////////////////
    '// Enumerates Constants Definition
    '// Event Messages.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Enum CommEventConstants
        ''' <summary>
        ''' Codes from 1001 report errors and codes below 1000 report events. CommEvent returns the
        ''' latest code when OnComm fires, and comEvReceive is also used internally to request a
        ''' call to OnDataReceive.
        ''' </summary>
        comEventBreak = 1001         ' A Break was Received.
        comEventFrame = 1004         ' Framing Error
        comEventOverrun = 1006       ' Port OverRun
        comEventRxOver = 1008        ' Receive Buffer OverFlow
        comEventRxParity = 1009      ' Parity Error
        comEventTxFull = 1010        ' Transmit Buffer Full
        comEvSend = 1               ' More than SThreshold characters sent
        comEvReceive = 2            ' Received RThreshold # of chars.
        comEvCTS = 3                ' Change in the CTS line.
        comEvDSR = 4                ' Change in the DSR line.
        comEvCD = 5                 ' Change in the CD line.
        comEvRing = 6               ' Change in the Ring Indicator.
        comEvEOF = 7
        comEvPower = &H100
    End Enum

    '//////////////////////////////////////////////////////////////////////////////////////////////
    '// Enumerates Constants Definition
    '// Handshaking Protocol.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Enum HandshakeConstants
        ''' <summary>
        ''' Handshaking casts these straight to System.IO.Ports.Handshake, whose members None,
        ''' XOnXOff, RequestToSend and RequestToSendXOnXOff have the same values 0 to 3, so their
        ''' order must stay as it is.
        ''' </summary>
        comNone                     ' No Handshaking
        comXonXoff                  ' XOn/XOff Handshaking
        comRtsCts                   ' Rts/Cts Handshaking
        comBoth
    End Enum

    '//////////////////////////////////////////////////////////////////////////////////////////////
    '// Enumerates Constants Definition
    '// Input Mode Selection.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Enum InputModeConstants
        ''' <summary>
        ''' Chooses what Input returns: a Byte() in binary mode, or an ASCII-decoded String in text
        ''' mode.
        ''' </summary>
        comInputModeText            ' Values contain text data.
        comInputModeBinary          ' Values contain binary data.
    End Enum

    ''' <summary>
    ''' Bit flags that can be combined. RAW reports bytes as they are written and read; GNetPlus and
    ''' GNet report only whole frames, rebuilt with their start and end bytes.
    ''' </summary>
    Public Enum CommMonitorTypeConstants As Integer
        comMonitorNone = 0
        comMonitorRAW = &H1
        comMonitorGNetPlus = &H2
        comMonitorGNet = &H4
    End Enum

    Public Enum CommMonitorEventConstants
        comEvOutput = 0
        comEvInput
    End Enum

    ''' <summary>
    ''' Selects which framed protocols OnDataReceive parses when no command is waiting. With None,
    ''' every received byte goes to the Input buffer while it has room, and frames start being
    ''' recognized only while a Query or SendGNetCMD of that kind is waiting. With a protocol
    ''' selected, the bytes of its frames are kept out of the Input buffer.
    ''' </summary>
    Public Enum GNetEventConstants
        GNetEvent_None = 0
        GNetEvent_GNetPlus = 1
        GNetEvent_GNet = 2
        GNetEvent_Both = GNetEvent_GNetPlus Or GNetEvent_GNet
    End Enum
#End Region

#Region "Public Event"
    ''' <summary>
    ''' OnComm, OnGNetPlus, OnGNetEvent and OnPort are raised only from m_oWinMsg_WindowProc, so
    ''' they arrive on the thread that created the component. OnMonitor is raised inline by Output,
    ''' Query, SendGNetCMD and OnDataReceive on whatever thread runs them. Its array is a fresh
    ''' copy, except for a Byte() passed to Output.
    ''' </summary>
    Public Event OnComm()
    Public Event OnGNetPlus(ByVal iEvent As Integer)
    Public Event OnGNetEvent(ByVal szEvent As String)
    Public Event OnPort(ByVal iAction As CommPortEventConstants, _
            ByVal CommPort As String)
    Public Event OnMonitor(ByVal iType As CommMonitorTypeConstants, _
                ByVal iEvent As CommMonitorEventConstants, ByRef bBuffer() As Byte)

    ''' <summary>
    ''' comEvRemoveClosed means the removed port was the open one, and the component closed it
    ''' before raising the event.
    ''' </summary>
    Public Enum CommPortEventConstants
        comEvRemove = 0
        comEvPlugin
        comEvRemoveClosed
    End Enum
#End Region

#Region "Public Variables"
    Public InputMode As InputModeConstants = InputModeConstants.comInputModeBinary
    Public RThreshold As Integer = 0
    Public CommLastError As String = Nothing
    ''' <summary>
    ''' The default, Both, makes SOH and STX start frame parsing even when no command is waiting.
    ''' </summary>
    Public GNetEvent As GNetEventConstants = GNetEventConstants.GNetEvent_Both
    ''' <summary>
    ''' Milliseconds. Query and SendGNetCMD wait this long after the write or after the latest
    ''' received chunk. OnDataReceive abandons a partial frame when the gap since the previous chunk
    ''' reaches this value. PortOpen copies it to the port's read and write timeouts only when
    ''' opening, so later changes reach those timeouts only after a reopen.
    ''' </summary>
    Public GNetTimeout As Integer = 1000
#End Region

#Region "Private Variables - Comm"
    ''' <summary>
    ''' VB Collection, indexed from 1 and kept in order by NumOfPorts; it is also the lock object
    ''' for building and filtering the list.
    ''' </summary>
    Private m_oPortInfos As New Collection
    ''' <summary>
    ''' Set by NumOfPorts so that the next unfiltered enumeration at Index 0 reuses the fresh list
    ''' instead of scanning the registry again; that call clears the flag.
    ''' </summary>
    Private m_bSkipListPorts As Boolean = False
    Private m_oEncode As New ASCIIEncoding
    Private m_oLastError As Exception
    Private m_iCommEvent As CommEventConstants = 0
    ''' <summary>
    ''' The four holding flags are refreshed only by the PinChanged handler.
    ''' </summary>
    Private m_bCDHolding As Boolean = False
    Private m_bCTSHolding As Boolean = False
    Private m_bDSRHolding As Boolean = False
    Private m_bRingHolding As Boolean = False
    Private m_iHandshaking As HandshakeConstants = HandshakeConstants.comNone
    ''' <summary>
    ''' Not passed to SerialPort. It sizes m_bRxBuffer on open and, with a floor of 4096, caps how
    ''' many bytes m_oRxBuffer may hold.
    ''' </summary>
    Private m_iInBufferSize As Integer = 1024
    Private m_iOutBufferSize As Integer = 1024
    ''' <summary>
    ''' Second re-entry guard for OnDataReceive, counting nested reads of the port.
    ''' </summary>
    Private m_iEnterDataReceived As Integer = 0
    ''' <summary>
    ''' Incremented, modulo 65536, on every run of OnDataReceive; the wait loops compare it with a
    ''' saved value to notice activity and restart their timeout.
    ''' </summary>
    Private m_iDataReceivedCount As Integer = 0
    Private m_iInputLen As Integer = 0
    ''' <summary>
    ''' Main re-entry guard. DoEvents in the wait loops, and posted receive events, can call
    ''' OnDataReceive while it is already running.
    ''' </summary>
    Private m_bIsOnDataReceived As Boolean = False
    ''' <summary>
    ''' Parser state kept between OnDataReceive calls, since a frame may arrive over several chunks.
    ''' </summary>
    Private m_iReceiveAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None
    ''' <summary>
    ''' Bytes outside frames, read by Input and counted by InBufferCount.
    ''' </summary>
    Private m_oRxBuffer As New ByteBuffer
    ''' <summary>
    ''' Frame being assembled by the parser, without its start byte.
    ''' </summary>
    Private m_oGNetBuffer As New GNetBuffer
    ''' <summary>
    ''' Data field of the last CRC-valid Query reply, whether ACK or NAK; GetReplyValue and
    ''' GetRegister read from it.
    ''' </summary>
    Private m_oGNetPlusReply As New ByteBuffer
    Private m_tGNetPlus As t_GNetPackage
    Private m_tGNet As t_GNetPackage
    Private m_bRxBuffer() As Byte
    Private m_iRxBufferCount As Integer
    ''' <summary>
    ''' WithEvents binds the DataReceived, ErrorReceived and PinChanged handlers below. The initial
    ''' name is only a default until CommPort or PortName is set.
    ''' </summary>
    Private WithEvents m_oSerialPort As SerialPort = New System.IO.Ports.SerialPort("COM1")
#End Region
#Region "Private Variables - GNetPlus"
    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK
    ''' <summary>
    ''' Slave address written into every Query frame; each CRC-valid reply replaces it with the
    ''' address that the reply carries.
    ''' </summary>
    Private m_bCurAddr As Byte = 0
    Private m_iGNetRetry As Integer = 3
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None
    ''' <summary>
    ''' Microsoft.VisualBasic.Timer is seconds since midnight as a Double; OnDataReceive multiplies
    ''' the difference by 1000 to compare it with GNetTimeout.
    ''' </summary>
    Private m_dblLastReceivedTime As Double = Microsoft.VisualBasic.Timer
    ''' <summary>
    ''' Set before every command write so that the next received chunk starts the parser from its
    ''' idle state.
    ''' </summary>
    Private m_bReSyncGNetPackage As Boolean = False
    ''' <summary>
    ''' Depth of Query and SendGNetCMD calls in progress, including calls re-entered through
    ''' DoEvents.
    ''' </summary>
    Private m_iBusy As Integer = 0
    Private m_bGNetPlus_Cancel As Boolean = False
    Private m_bGNet_Cancel As Boolean = False
    Private WithEvents m_oWinMsg As clsWinMsg
    ''' <summary>
    ''' Requested chunk size for register transfers; the device's own limit, read by Polling, caps
    ''' it.
    ''' </summary>
    Private m_iGNetPlusBufferSize As Integer = GNETPLUS_DEFAULT_PACKAGE_SIZE
    Private m_iMaxGNetPlusBufferSize As Integer = GNETPLUS_DEFAULT_PACKAGE_SIZE
    Private m_iCommMonitorType As CommMonitorTypeConstants = CommMonitorTypeConstants.comMonitorNone
    Private m_bIsPortOpen As Boolean
#End Region

    Public Sub New()
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Reset the ActiveX propotities
        '//
        '//////////////////////////////////////////////////////////////////////////////////////////////
        ' Reset ActiveX Properties for ActiveX Creation.
        ' Initialize class-level constants.
        Settings = "19200,N,8,1"
        ' The defaults go through the property setters, so SerialPort receives them while it is
        ' still closed.
        Handshaking = HandshakeConstants.comNone
        InBufferSize = 1024
        OutBufferSize = 1024

        m_tGNetPlus.oPackage = New GNetBuffer
        m_tGNet.oPackage = New GNetBuffer
        ' The hidden window is created here, so its handle, and every public event except
        ' OnMonitor, belong to the constructing thread, which must pump messages for those events
        ' to be raised.
        m_oWinMsg = New clsWinMsg

        Try
            m_oSerialPort.ReadTimeout = GNetTimeout
            m_oSerialPort.WriteTimeout = GNetTimeout
        Catch ex As Exception
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
            m_oLastError = ex
        End Try

    End Sub

    ''' <summary>
    ''' Closes the SerialPort's internal stream, found by reflection under the private field name
    ''' internalSerialStream; PortOpen calls it for a port that reports closed although this
    ''' component opened it. On Error Resume Next makes every failure silent, and if the field does
    ''' not exist in the running framework, GetField returns Nothing and nothing is done.
    ''' </summary>
    Private Sub TerminateSerialPort(ByRef oSerialPort As SerialPort)
        On Error Resume Next
        Dim oStreamField As System.Reflection.FieldInfo = oSerialPort.GetType().GetField("internalSerialStream", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        If Not oStreamField Is Nothing Then
            Dim oSerialStream As Object = oStreamField.GetValue(oSerialPort)
            If Not oSerialStream Is Nothing Then
                With oSerialStream
                    .Flush()
                    .Close()
                    .Dispose()
                End With
                oStreamField.SetValue(oSerialPort, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds m_oPortInfos from the registry and returns its count. On NT, the Enum lists of
    ''' services give device instance keys. A device counts when its Service contains 'Serial' or
    ''' its Class contains 'Ports', and its Device Parameters hold a PortName starting with COM. On
    ''' Windows 9x the dynamic Config Manager data is walked instead. Each accepted port gets a
    ''' class label and is inserted in port order.
    ''' </summary>
    Public Function NumOfPorts() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enumerates Serial Ports Installed.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim iChildCount As Integer
        Dim iSubCount As Integer
        Dim iChild As Integer
        Dim iService As Integer
        Dim iPortStart As Integer
        Dim i As Integer
        Dim iPortNumber As Integer
        Dim bInserted As Boolean
        Dim bExclude As Boolean
        Dim bIsComPort As Boolean
        Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim oSubKey As Microsoft.Win32.RegistryKey = Nothing
        Dim sbUSB As New StringBuilder
        Dim szClass As String
        Dim szService As String
        Dim szHardwareKey As String
        Dim szMfg As String
        Dim szHardwareID As String
        Dim szPortName As String
        Dim iSlash As Integer
        Dim iDash As Integer
        Dim iSharp As Integer
        Dim iSemicolon As Integer
        Dim szSubChild As String
        Dim szChildName As String
        Dim szUSB As String
        Dim szServices() As String = Nothing

        ' Initialize collection
        SyncLock m_oPortInfos
            Dim oPortInfo As clsPortInfo
            ' The list is rebuilt from scratch on every call.
            m_oPortInfos.Clear()

            '// Supported Only NT(Win2K/XP/2003)
            Select Case Environment.OSVersion.Platform
                Case PlatformID.Win32NT
                    Dim oHardwareKeys As New List(Of String)

                    oRegKey = Microsoft.Win32.Registry.LocalMachine _
                    .OpenSubKey("SYSTEM\CurrentControlSet\Services")
                    If Not oRegKey Is Nothing Then
                        Try
                            ' Every service is scanned, not only serial drivers; services without
                            ' an Enum key contribute no devices.
                            szServices = oRegKey.GetSubKeyNames
                        Catch ex As Exception
                        End Try
                    End If
                    If szServices Is Nothing Then
                        ' Fixed list of service names scanned when the Services key cannot be
                        ' listed.
                        szServices = Split("serenum Ser2pl64 BTHMODEM", " ")
                    End If
                    For iService = 0 To UBound(szServices)
                        oRegKey = Microsoft.Win32.Registry.LocalMachine _
                        .OpenSubKey("SYSTEM\CurrentControlSet\Services\" + szServices(iService) + "\Enum")
                        If Not oRegKey Is Nothing Then
                            Try
                                ' Enum holds Count and values named 0, 1, 2 and so on, each giving
                                ' a device instance path under the Enum tree.
                                iChildCount = CType(oRegKey.GetValue("Count", 0), Integer)
                            Catch ex As Exception
                                iChildCount = 0
                            End Try
                        Else
                            iChildCount = 0
                        End If
                        szService = Nothing
                        For iChild = 0 To (iChildCount - 1)
                            szHardwareKey = CType(oRegKey.GetValue(CStr(iChild)), String)
                            If Not oSubKey Is Nothing Then
                                oSubKey = Nothing
                            End If
                            ' oHardwareKeys records instance paths already seen, so a device
                            ' listed by several services is examined once. A repeat leaves oSubKey
                            ' Nothing and is skipped.
                            If Not oHardwareKeys.Count = 0 Then
                                If oHardwareKeys.IndexOf(szHardwareKey) = -1 Then
                                    oHardwareKeys.Add(szHardwareKey)
                                    oSubKey = Microsoft.Win32.Registry.LocalMachine _
                                    .OpenSubKey("SYSTEM\CurrentControlSet\Enum\" + szHardwareKey)
                                End If
                            Else
                                oHardwareKeys.Add(szHardwareKey)
                                oSubKey = Microsoft.Win32.Registry.LocalMachine _
                                    .OpenSubKey("SYSTEM\CurrentControlSet\Enum\" + szHardwareKey)
                            End If
                            bInserted = False
                            szHardwareID = Nothing
                            szPortName = Nothing
                            szMfg = Nothing
                            If Not oSubKey Is Nothing Then
                                Try
                                    ' A device is accepted when its Service contains 'Serial' or
                                    ' its Class contains 'Ports', ignoring case.
                                    If InStr(CStr(oSubKey.GetValue("Service")), "Serial", CompareMethod.Text) > 0 _
                                    OrElse InStr(CStr(oSubKey.GetValue("Class")), "Ports", CompareMethod.Text) > 0 Then
                                        szMfg = CType(oSubKey.GetValue("Mfg"), String)
                                        ' Only when the OS major version is exactly 6 is an Mfg
                                        ' value starting with '@' cut to the text after its first
                                        ' semicolon, e.g. '@x.inf,%m%;Maker' becomes 'Maker'.
                                        If Environment.OSVersion.Version.Major = 6 Then 'Windows Vista or Later
                                            iSemicolon = InStr(szMfg, ";")
                                            If iSemicolon > 0 AndAlso Left(szMfg, 1) = "@" Then
                                                szMfg = Mid(szMfg, iSemicolon + 1)
                                            End If
                                        End If
                                        ' HardwareID is a multi-string. Joining it with NUL keeps
                                        ' the first ID at the front, where the backslash search
                                        ' below looks.
                                        szHardwareID = Join(CType(oSubKey.GetValue("HardwareID"), String()), vbNullChar)
                                        ' szService now holds the device's own Service value,
                                        ' which becomes its label unless the branch below replaces
                                        ' it.
                                        szService = Trim(CStr(oSubKey.GetValue("Service")))
                                        oSubKey = Microsoft.Win32.Registry.LocalMachine _
                                        .OpenSubKey("SYSTEM\CurrentControlSet\Enum\" + szHardwareKey + _
                                            "\Device Parameters")
                                        ' PortName comes from the Device Parameters subkey. A
                                        ' missing subkey makes this call throw, and the Catch then
                                        ' drops the device.
                                        szPortName = CType(oSubKey.GetValue("PortName"), String)
                                        If Not szPortName Is Nothing AndAlso szPortName.StartsWith("COM") Then
                                            bInserted = True
                                        End If
                                        If Not oSubKey Is Nothing Then
                                            oSubKey = Nothing
                                        End If
                                    End If
                                Catch ex As Exception
                                    bInserted = False
                                End Try
                            End If

                            If bInserted = True Then    'Serial Device
                                ' The label is derived afresh for devices found under the first
                                ' service scanned, or with an empty Service value. It is the first
                                ' segment of the hardware ID; failing that, the first segment of
                                ' the instance key unless that key is a ROOT key; failing that,
                                ' the whole joined hardware ID. That name's own Enum list is then
                                ' searched for an entry matching this device, and a match prefixes
                                ' the entry's bus segment, giving a label such as 'USB.XYZ'.
                                If iService = 0 _
                                        OrElse szService Is Nothing _
                                        OrElse Len(szService) = 0 Then
                                    iSlash = InStr(szHardwareID, "\")
                                    If iSlash > 1 Then
                                        szService = Left(szHardwareID, iSlash - 1)
                                    Else
                                        iSlash = InStr(szHardwareKey, "\")
                                        If iSlash > 1 AndAlso InStr(szHardwareKey, "ROOT\", CompareMethod.Text) = 0 Then
                                            szService = Left(szHardwareKey, iSlash - 1)
                                        Else
                                            szService = szHardwareID
                                        End If
                                    End If

                                    oSubKey = Microsoft.Win32.Registry.LocalMachine _
                                    .OpenSubKey("SYSTEM\CurrentControlSet\Services\" + szService + "\Enum")
                                    If Not oSubKey Is Nothing Then
                                        Try
                                            iSubCount = CType(oSubKey.GetValue("Count", 0), Integer)
                                        Catch ex As Exception
                                            iSubCount = 0
                                        End Try
                                    Else
                                        iSubCount = 0
                                    End If
                                    bExclude = False
                                    szChildName = Nothing
                                    ' Each entry has the form 'BUS\rest'. It matches when the rest
                                    ' appears whole in this device's instance key. Otherwise the
                                    ' rest is cut into pieces at its first backslash and at a '&'
                                    ' before it, and it matches when every piece appears in the
                                    ' key. The first match ends the search.
                                    For i = 0 To (iSubCount - 1)
                                        szSubChild = CType(oSubKey.GetValue(CStr(i)), String)
                                        iSlash = InStr(szSubChild, "\")
                                        If iSlash > 1 Then
                                            szChildName = Left(szSubChild, iSlash - 1)
                                            szSubChild = Mid(szSubChild, iSlash + 1)
                                            If InStr(szHardwareKey, szSubChild, CompareMethod.Text) > 0 Then
                                                bExclude = True
                                            Else
                                                iDash = InStr(szSubChild, "\")
                                                iSharp = InStr(szSubChild, "&")
                                                If iDash > 0 Then
                                                    ' The Mid statement overwrites a single character
                                                    ' with NUL, so Split can then break the string at
                                                    ' that spot.
                                                    Mid(szSubChild, iDash) = vbNullChar

                                                    ' A '&' lying after the backslash is not used as a
                                                    ' cut, so the text is cut at most once at a
                                                    ' backslash and once at a '&'.
                                                    If iSharp > 0 And iSharp > iDash Then
                                                        iSharp = 0
                                                    End If
                                                End If
                                                If iSharp > 0 Then
                                                    Mid(szSubChild, iSharp) = vbNullChar
                                                End If
                                                Dim oFilter() As String = Split(szSubChild, vbNullChar)
                                                If oFilter.Length > 0 Then
                                                    bExclude = True
                                                    For iSharp = 0 To oFilter.Length - 1
                                                        If InStr(szHardwareKey, oFilter(iSharp), CompareMethod.Text) = 0 Then
                                                            bExclude = False
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                oFilter = Nothing
                                            End If
                                        End If
                                        ' A match whose bus segment equals the current name leaves
                                        ' the label unchanged.
                                        If bExclude AndAlso (szChildName.Length > 0) Then
                                            If szChildName = szService Then

                                            Else
                                                szService = szChildName + "." + szService
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If

                                If Not oSubKey Is Nothing Then
                                    oSubKey = Nothing
                                End If

                                oPortInfo = New clsPortInfo
                                If Not szPortName Is Nothing _
                                    AndAlso Left(szPortName, 3) = "COM" Then
                                    iPortNumber = CInt(Mid(szPortName, 4))
                                Else
                                    iPortNumber = 0
                                End If
                                With oPortInfo
                                    .szClass = szService
                                    .szPortName = szPortName
                                    .iPortNumber = iPortNumber
                                    .szMFG = szMfg
                                    .szHardwareID = szHardwareID
                                End With
                                iPortNumber = CInt(Mid(szPortName, 4))
                                bInserted = False

                                ' Sorted insert: the new port goes before the first entry that has
                                ' a positive number greater than its own, or whose name sorts
                                ' after its own. Example: with COM3 and COM10 listed, COM4 passes
                                ' COM3 (4 is not less than 3, and 'COM4' does not sort before
                                ' 'COM3') and goes before COM10, giving COM3, COM4, COM10.
                                For i = 1 To m_oPortInfos.Count
                                    With CType(m_oPortInfos.Item(i), clsPortInfo)
                                        Select Case True
                                            Case .iPortNumber > 0 AndAlso iPortNumber < .iPortNumber
                                                ' Add port to collection
                                                m_oPortInfos.Add(oPortInfo, , i)
                                                bInserted = True
                                                Exit For
                                            Case szPortName < .szPortName
                                                ' Add port to collection
                                                m_oPortInfos.Add(oPortInfo, , i)
                                                bInserted = True
                                                Exit For
                                        End Select
                                    End With
                                Next
                                If Not bInserted Then
                                    ' Add port to collection
                                    m_oPortInfos.Add(oPortInfo)
                                End If
                                oPortInfo = Nothing
                            End If
                        Next
                        If Not oRegKey Is Nothing Then oRegKey.Close()
                    Next
                    szServices = Nothing

                ' Windows 9x path. The first pass collects every USB hardware key into szUSB,
                ' separated by NUL; the second pass keeps devices whose Enum entry has Class
                ' 'Ports' and a PortName containing COM.
                Case PlatformID.Win32S, PlatformID.Win32Windows
                    'Windows 9x not need to know I'm serial device or not
                    oRegKey = Microsoft.Win32.Registry.DynData.OpenSubKey("Config Manager\Enum")
                    szServices = oRegKey.GetSubKeyNames
                    oRegKey = Nothing
                    For i = 0 To szServices.Length - 1
                        oRegKey = Microsoft.Win32.Registry.DynData.OpenSubKey("Config Manager\Enum\" + szServices(i))
                        Try
                            szHardwareKey = CType(oRegKey.GetValue("HardWareKey"), String)
                            If InStr(szHardwareKey, "USB\", CompareMethod.Text) > 0 Then
                                sbUSB.Append(vbNullChar + szHardwareKey)
                            End If
                            oRegKey = Nothing
                        Catch ex As Exception

                        End Try
                    Next

                    If Not sbUSB Is Nothing Then
                        szUSB = sbUSB.ToString()
                    Else
                        szUSB = Nothing
                    End If
                    sbUSB = Nothing
                    For i = 0 To szServices.Length - 1
                        Try
                            oRegKey = Microsoft.Win32.Registry.DynData.OpenSubKey("Config Manager\Enum\" + szServices(i))
                            szHardwareKey = CType(oRegKey.GetValue("HardWareKey"), String)
                        Catch ex As Exception
                            szHardwareKey = Nothing
                        End Try
                        oRegKey = Nothing
                        bInserted = False
                        szMfg = Nothing
                        szClass = Nothing
                        szPortName = Nothing
                        If Not szHardwareKey Is Nothing AndAlso szHardwareKey.Length > 0 Then
                            oRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Enum\" + szHardwareKey)
                            If Not oRegKey Is Nothing Then
                                If InStr(CStr(oRegKey.GetValue("Class")), "Ports", CompareMethod.Text) > 0 Then
                                    bIsComPort = False
                                    Try
                                        szPortName = CType(oRegKey.GetValue("PortName"), String)
                                        szMfg = CType(oRegKey.GetValue("Mfg"), String)
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        ' A HardwareID value that cannot be converted to a single
                                        ' String makes the hardware key the label instead, minus a
                                        ' leading 'ROOT\'.
                                        szClass = CType(oRegKey.GetValue("HardwareID"), String)
                                    Catch ex As Exception
                                        bIsComPort = True
                                    End Try
                                    If bIsComPort Then
                                        If InStr(szHardwareKey, "ROOT\", CompareMethod.Text) = 1 Then
                                            szClass = Mid(szHardwareKey, 6)
                                        Else
                                            szClass = szHardwareKey
                                        End If
                                    End If
                                    If InStr(szPortName, "COM", CompareMethod.Binary) > 0 Then
                                        bInserted = True
                                    End If
                                End If
                            End If
                            oRegKey = Nothing
                        End If

                        If bInserted = True Then
                            iSlash = InStr(szClass, "\")
                            ' The label is the part before the first backslash of the hardware ID,
                            ' else of the hardware key, else the whole hardware ID.
                            If iSlash > 1 Then
                                szService = Left(szClass, iSlash - 1)
                            Else
                                iSlash = InStr(szHardwareKey, "\")
                                If iSlash > 1 Then
                                    szService = Left(szHardwareKey, iSlash - 1)
                                Else
                                    szService = szClass
                                End If
                            End If
                            ' Labels other than USB get a 'USB.' prefix when the VID/PID part of
                            ' the hardware key occurs in one of the USB keys collected in the
                            ' first pass.
                            If szService IsNot Nothing AndAlso StrComp(szService, "USB", CompareMethod.Text) <> 0 Then

                                iSlash = InStr(szHardwareKey, "\")
                                szSubChild = Nothing
                                If iSlash > 0 Then
                                    ' PID_0072 & MI_00 &VID_04D8&REV_0000&MI_00

                                    iDash = InStr(szHardwareKey, "PID_", CompareMethod.Text)
                                    If iDash > 0 Then
                                        ' Adding 8 moves past 'PID_' and four digits. For key
                                        ' 'XYZ\VID_1234+PID_5678\0000', the slash is at 4 and
                                        ' 'PID_' at 14, so iDash is 22, and the 17 characters from
                                        ' position 5 are 'VID_1234+PID_5678'.
                                        iDash += 8
                                    End If
                                    If iDash > iSlash Then
                                        szSubChild = Mid(szHardwareKey, iSlash + 1, iDash - iSlash - 1)
                                        iSlash = InStr(szSubChild, "+")
                                        If iSlash > 0 Then
                                            ' The first '+' becomes '&' before the search in
                                            ' szUSB, so the example above is searched as
                                            ' 'VID_1234&PID_5678'.
                                            Mid(szSubChild, iSlash, 1) = "&"
                                        End If
                                    End If
                                End If

                                If Not szSubChild Is Nothing _
                                    AndAlso szSubChild.Length > 0 AndAlso szUSB IsNot Nothing _
                                    AndAlso InStr(szUSB, szSubChild, CompareMethod.Text) > 0 Then
                                    szService = "USB." + szService
                                End If
                            End If

                            oPortInfo = New clsPortInfo
                            If Not IsNothing(szPortName) _
                                AndAlso Left(szPortName, 3) = "COM" Then
                                iPortNumber = CInt(Mid(szPortName, 4))
                            Else
                                iPortNumber = 0
                            End If
                            With oPortInfo
                                .szClass = szService
                                .szPortName = szPortName
                                .iPortNumber = iPortNumber
                                .szMFG = szMfg
                                .szHardwareID = szClass
                            End With
                            bInserted = False

                            ' Same ordering rule as the sorted insert in the NT branch.
                            For iPortStart = 1 To m_oPortInfos.Count
                                With CType(m_oPortInfos.Item(iPortStart), clsPortInfo)
                                    Select Case True
                                        Case .iPortNumber > 0 AndAlso iPortNumber < .iPortNumber
                                            ' Add port to collection
                                            m_oPortInfos.Add(oPortInfo, , iPortStart)
                                            bInserted = True
                                            Exit For
                                        Case szPortName < .szPortName
                                            ' Add port to collection
                                            m_oPortInfos.Add(oPortInfo, , iPortStart)
                                            bInserted = True
                                            Exit For
                                    End Select
                                End With
                            Next
                            If Not bInserted Then
                                ' Add port to collection
                                m_oPortInfos.Add(oPortInfo)
                            End If
                            oPortInfo = Nothing
                        End If
                    Next
                    szServices = Nothing
            End Select
        End SyncLock
        ' Return collection count
        m_bSkipListPorts = True
        Return m_oPortInfos.Count
    End Function

    ''' <summary>
    ''' Removes entries from the list left by the last scan, without rescanning, and returns the
    ''' remaining count. The filter is a list of class labels separated by ';', each optionally
    ''' preceded by '!', and it is wrapped in ';' at both ends. If the filter contains any '!',
    ''' entries it does not mention are removed; otherwise they are kept. Example: 'USB;!MODEM'
    ''' keeps USB, removes MODEM and removes every other label.
    ''' </summary>
    Public Function NumOfPorts(ByVal PortFilter As String) As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enumerates Serial Ports Installed.
        '// Format PortFilter:   1)	[!] = indicates whether to Exclude or Include
        '//							    [+] = indicates whether to Include or Exclude
        '//						   2)	MODEM = any device class
        '//
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim bExclude As Boolean

        '** check if the filter contains ! (exclude)
        PortFilter = ";" + PortFilter + ";"
        If InStr(PortFilter, "!") > 0 Then
            bExclude = True
        Else
            bExclude = False
        End If

        SyncLock m_oPortInfos
            Dim bRemove As Boolean
            Dim i As Integer
            Dim iPosition As Integer

            ' Walks backward so that removing item i leaves the unvisited items 1 to i-1 at their
            ' indices.
            For i = m_oPortInfos.Count To 1 Step -1
                bRemove = bExclude
                With CType(m_oPortInfos.Item(i), clsPortInfo)
                    ' InStr finds the label as a substring at its first occurrence, and only the
                    ' character just before it decides: ';' keeps the port, '!' removes it, and
                    ' anything else leaves the default.
                    iPosition = InStr(PortFilter, .szClass)
                    If iPosition > 0 Then
                        Dim szChar As String = Mid(PortFilter, iPosition - 1, 1)
                        If szChar = ";" Then
                            bRemove = False
                        ElseIf szChar = "!" Then
                            bRemove = True
                        End If
                    End If
                    If bRemove Then ' Serial device is in the excluded list, eliminate it from collection
                        m_oPortInfos.Remove(i)
                    End If
                End With
            Next
        End SyncLock
        Return m_oPortInfos.Count
    End Function

    ''' <summary>
    ''' Index 0 applies the filter to the list left by the last scan without scanning again, so the
    ''' list must already have been built by NumOfPorts or an unfiltered enumeration. Index counts
    ''' from zero; an index past the end, or a port number too large for Short, returns 0.
    ''' </summary>
    Public Function EnumCommPortNum(ByVal Index As Integer, _
                    ByVal PortFilter As String) As Short
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enumerates Serial Ports Installed.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim sResults As Short = 0
        If Index = 0 Then
            NumOfPorts(PortFilter)
            m_bSkipListPorts = False
        End If
        Try
            With CType(m_oPortInfos.Item(Index + 1), clsPortInfo)
                sResults = CShort(.iPortNumber)
            End With
        Catch ex As Exception
            sResults = 0
        End Try
        Return sResults
    End Function

    Public Function EnumCommPortNum(ByVal Index As Integer) As Short
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enumerates Serial Ports Installed.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim sResults As Short = 0

        ' Index 0 rescans unless NumOfPorts has just run, and it clears the flag so that the
        ' following Index 0 call rescans. Later indexes read the existing list.
        If Index = 0 Then
            If Not m_bSkipListPorts Then
                NumOfPorts()
            End If
            m_bSkipListPorts = False
        End If
        Try
            With CType(m_oPortInfos.Item(Index + 1), clsPortInfo)
                sResults = CShort(.iPortNumber)
            End With
        Catch ex As Exception
            sResults = 0
        End Try
        Return sResults
    End Function

    Public Function EnumCommPort(ByVal Index As Integer, _
        ByVal PortFilter As String) As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enumerates Serial Ports Installed.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim sResults As String = Nothing

        ' Index 0 filters the current list as EnumCommPortNum does; an index past the end returns
        ' Nothing.
        If Index = 0 Then
            NumOfPorts(PortFilter)
            m_bSkipListPorts = False
        End If
        Try
            With CType(m_oPortInfos.Item(Index + 1), clsPortInfo)
                sResults = .szPortName
            End With
        Catch ex As Exception
            sResults = Nothing
        End Try
        Return sResults
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enumerates Serial Ports Installed.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim sResults As String = Nothing
        ' Same rescan rule as the unfiltered EnumCommPortNum; an index past the end returns
        ' Nothing.
        If Index = 0 Then
            If Not m_bSkipListPorts Then
                NumOfPorts()
            End If
            m_bSkipListPorts = False
        End If
        Try
            With CType(m_oPortInfos.Item(Index + 1), clsPortInfo)
                sResults = .szPortName
            End With
        Catch ex As Exception
            sResults = Nothing
        End Try

        Return sResults
    End Function
    ''' <summary>
    ''' Returns the label of the last entry with this port number, or Nothing when none matches. The
    ''' string overload below stops at the first name that matches, ignoring case.
    ''' </summary>
    Public Function CommPortClass(ByVal CommPort As Integer) As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Returns the Device Class of a Serial Device,
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim i As Integer
        Dim szClass As String = Nothing

        For i = 1 To m_oPortInfos.Count
            With CType(m_oPortInfos.Item(i), clsPortInfo)
                If .iPortNumber = CommPort Then
                    szClass = .szClass
                End If
            End With
        Next
        Return szClass
    End Function

    Public Function CommPortClass(ByVal CommPort As String) As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Returns the Device Class of a Serial Device,
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim i As Integer
        Dim szClass As String = Nothing

        For i = 1 To m_oPortInfos.Count
            With CType(m_oPortInfos.Item(i), clsPortInfo)
                If StrComp(.szPortName, CommPort, CompareMethod.Text) = 0 Then
                    szClass = .szClass
                    Exit For
                End If
            End With
        Next
        Return szClass
    End Function

    ''' <summary>
    ''' Builds lines 'Class=', 'MFG=', 'PortName=' and 'HardwareID=', each ended by CRLF, for the
    ''' first entry with this number; it returns an empty string when none matches, and fields that
    ''' are Nothing appear as empty values.
    ''' </summary>
    Public Function CommPortInfo(ByVal CommPort As Integer) As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Returns the Device Information of a Serial Device,
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim i As Integer
        Dim sbInfo As StringBuilder = New StringBuilder
        For i = 1 To m_oPortInfos.Count
            With CType(m_oPortInfos.Item(i), clsPortInfo)
                If .iPortNumber = CommPort Then
                    sbInfo.Append("Class=" + .szClass + vbCrLf)
                    sbInfo.Append("MFG=" + .szMFG + vbCrLf)
                    sbInfo.Append("PortName=" + .szPortName + vbCrLf)
                    sbInfo.Append("HardwareID=" + .szHardwareID + vbCrLf)
                    Exit For
                End If
            End With
        Next

        Return sbInfo.ToString()
    End Function

    Public Function CommPortInfo(ByVal CommPort As String) As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Returns the Device Information of a Serial Device,
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Dim i As Integer
        Dim sbInfo As StringBuilder = New StringBuilder
        For i = 1 To m_oPortInfos.Count
            With CType(m_oPortInfos.Item(i), clsPortInfo)
                If StrComp(.szPortName, CommPort, CompareMethod.Text) = 0 Then
                    sbInfo.Append("Class=" + .szClass + vbCrLf)
                    sbInfo.Append("MFG=" + .szMFG + vbCrLf)
                    sbInfo.Append("PortName=" + .szPortName + vbCrLf)
                    sbInfo.Append("HardwareID=" + .szHardwareID + vbCrLf)
                    Exit For
                End If
            End With
        Next

        Return sbInfo.ToString()
    End Function

    ''' <summary>
    ''' Text for the last recorded code: Nothing for OK. The unknown cases append
    ''' m_oLastError.ToString(), which includes the exception type, message and stack trace.
    ''' </summary>
    Public Function GNetErrorCodeStr() As String
        Dim sResults As String
        Select Case m_iGNetErrorCode
            Case GNetErrorConstants.IDS_MF_ERR_OK
                sResults = Nothing
            Case GNetErrorConstants.IDS_MF_ERR_CRCNZ
                sResults = "CRC Not Zero"
            Case GNetErrorConstants.IDS_MF_ERR_CRC
                sResults = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_EMPTY
                sResults = "Empty"
            Case GNetErrorConstants.IDS_MF_ERR_AUTH
                sResults = "Authentication Error"
            Case GNetErrorConstants.IDS_MF_ERR_PTY
                sResults = "Parity Error"
            Case GNetErrorConstants.IDS_MF_ERR_CODE
                sResults = "Code Error"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWN
                sResults = "Unknown"
            Case GNetErrorConstants.IDS_MF_ERR_SERNR
                sResults = "Sernr Error"
            Case GNetErrorConstants.IDS_MF_ERR_KEY
                sResults = "Key Error"
            Case GNetErrorConstants.IDS_MF_ERR_NOAUTH
                sResults = "Not Authenticate Error"
            Case GNetErrorConstants.IDS_MF_ERR_BITCOUNT
                sResults = "Bit Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_BYTECOUNT
                sResults = "Byte Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_IDLE
                sResults = "Idle"
            Case GNetErrorConstants.IDS_MF_ERR_TRANSFER
                sResults = "Transfer Error"
            Case GNetErrorConstants.IDS_MF_ERR_WRITE
                sResults = "Write Error"
            Case GNetErrorConstants.IDS_MF_ERR_INCR
                sResults = "Increment Error"
            Case GNetErrorConstants.IDS_MF_ERR_DECR
                sResults = "Decrement Error"
            Case GNetErrorConstants.IDS_MF_ERR_READ
                sResults = "Read Error"
            Case GNetErrorConstants.IDS_MF_ERR_ORVERFLOW
                sResults = "Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_POLLING
                sResults = "Polling"
            Case GNetErrorConstants.IDS_MF_ERR_FRAMING
                sResults = "Framing Error"
            Case GNetErrorConstants.IDS_MF_ERR_ACCESS
                sResults = "Access Error"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWNCMD
                sResults = "Unknown Command"
            Case GNetErrorConstants.IDS_MF_ERR_COLLISION
                sResults = "Collision Error"
            Case GNetErrorConstants.IDS_MF_ERR_INIT
                sResults = "Initialize Error"
            Case GNetErrorConstants.IDS_MF_ERR_INTERFACE
                sResults = "Interface Error"
            Case GNetErrorConstants.IDS_MF_ERR_TIMEOUT
                sResults = "Access Timeout"
            Case GNetErrorConstants.IDS_MF_ERR_NOBIT
                sResults = "No Bit Wise Anticollision"
            Case GNetErrorConstants.IDS_MF_ERR_MFUNKNOWN
                sResults = "Unknown"
            Case GNetErrorConstants.IDS_MF_ERR_QUIT
                sResults = "Quit"
            Case GNetErrorConstants.IDS_MF_ERR_NOTAG
                sResults = "No Tag Error"
            Case GNetErrorConstants.IDS_MF_ERR_CHKFAILED
                sResults = "Check Failed"
            Case GNetErrorConstants.IDS_MF_ERR_COMP
                sResults = "Check Comp Error"
            Case GNetErrorConstants.IDS_MF_ERR_RXBUFOVER
                sResults = "Receive Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_SENDNR
                sResults = "Send Byte NR"
            Case GNetErrorConstants.IDS_MF_ERR_TXBUFOVER
                sResults = "Transmit Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_BAUDRATE
                sResults = "Baudrate Not Support"
            Case GNetErrorConstants.IDS_MF_ERR_BAUD_REQ
                sResults = "Same Baudrate Required"
            Case GNetErrorConstants.IDS_MF_ERR_PARAM
                sResults = "Wrong Parameter Value"
            Case GNetErrorConstants.IDS_MF_ERR_BREAK
                sResults = "Break"
            Case GNetErrorConstants.IDS_MF_ERR_NY_IMP
                sResults = "NY Implemented"
            Case GNetErrorConstants.IDS_MF_ERR_NORC500
                sResults = "No Mifare RC500"
            Case GNetErrorConstants.IDS_MF_ERR_RC500NOTAUTH
                sResults = "Mifrare RC500 Not Authenticate"
            Case GNetErrorConstants.IDS_MF_ERR_DESMODE
                sResults = "Wrong DES Mode"
            Case GNetErrorConstants.IDS_MF_ERR_HOSTAUTH
                sResults = "Host Authenticate Failed"
            Case GNetErrorConstants.IDS_MF_ERR_LOADMODE
                sResults = "Wrong Load Mode"
            Case GNetErrorConstants.IDS_MF_ERR_DESKEY
                sResults = "Wrong DES Key"
            Case GNetErrorConstants.IDS_MF_ERR_KEYLOAD
                sResults = "Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_FIFOBUF
                sResults = "FIFO Buffer Error"
            Case GNetErrorConstants.IDS_MF_ERR_ADDRESS
                sResults = "Address Error"
            Case GNetErrorConstants.IDS_MF_ERR_DES_KEYLOAD
                sResults = "DES Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_SEL_CNT
                sResults = "Wrong Select CNT"
            Case GNetErrorConstants.IDS_MF_ERR_TESTMODE
                sResults = "Wrong Test Mode"
            Case GNetErrorConstants.IDS_MF_ERR_TEST
                sResults = "Test Failed"
            Case GNetErrorConstants.IDS_MF_ERR_TIMEOUTCOUNT
                sResults = "Timeout Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_CMDABORT
                sResults = "Command Abort"
            Case GNetErrorConstants.IDS_MF_ERR_INVALID_BASE
                sResults = "Invalid Base"
            Case GNetErrorConstants.IDS_MF_ERR_RC500_RESET
                sResults = "Mifare RC500 Reset"
            Case GNetErrorConstants.IDS_MF_ERR_WRONG_VALUE
                sResults = "Wrong Value"
            Case GNetErrorConstants.IDS_MF_ERR_VALUE
                sResults = "Value Error"
            Case GNetErrorConstants.IDS_MF_ERR_SAK
                sResults = "SAK Error"
            Case GNetErrorConstants.IDS_MF_ERR_DENY
                sResults = "Deny"
            Case GNetErrorConstants.IDS_MF_ERR_ILLEGAL
                sResults = "Illegal"
            Case GNetErrorConstants.IDS_MF_ERR_OVERRUN
                sResults = "Overrun"
            Case GNetErrorConstants.IDS_MF_ERR_CRC_ERROR
                sResults = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_OUTOFMEM
                sResults = "Out of memory"
            Case GNetErrorConstants.IDS_MF_ERR_OUTOFRANGE
                sResults = "Out of range"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWN_ERROR
                sResults = "Unknown"
            Case GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                If m_oLastError Is Nothing Then
                    sResults = "Unknown Error"
                Else
                    sResults = "Unknown Error(" + m_oLastError.ToString + ")"
                End If
            Case GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                sResults = "Port Closed"
            Case GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                sResults = "Communication Timeout"
            Case GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
                sResults = "Lost Bytes"
            Case GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
                sResults = "Out Of Size"
            Case GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                sResults = "GNetPlus CRC16/GNet CheckSum Error"
            Case GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
                sResults = "Waiting the Command Finish"
            Case GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                sResults = "User Cancel"
            Case Else
                If m_oLastError Is Nothing Then
                    sResults = "Unknown"
                Else
                    sResults = "Unknown(" + m_oLastError.ToString + ")"
                End If
        End Select
        Return sResults
    End Function

    ''' <summary>
    ''' The code persists until the next Query or SendGNetCMD resets it to OK; property setters
    ''' record failures but never clear an earlier code.
    ''' </summary>
    Public Function GNetErrorCode() As GNetErrorConstants
        Return m_iGNetErrorCode
    End Function

    ''' <summary>
    ''' Reverses the byte order by moving the low byte of Value into the result eight times, e.g.
    ''' &amp;H0102030405060708 becomes &amp;H0807060504030201. The Integer and Short forms do the
    ''' same over 4 and 2 bytes, so &amp;H12345678 becomes &amp;H78563412.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Long) As Long
        Dim i As Integer
        Dim lResults As Long = 0

        For i = 0 To 7
            lResults <<= 8
            lResults = lResults Or (Value And &HFF)
            Value >>= 8
        Next
        Return lResults
    End Function

    Public Function SwapValue(ByVal Value As Integer) As Integer
        Dim iResults As Integer = 0
        Dim i As Integer

        For i = 0 To 3
            iResults <<= 8
            iResults = iResults Or (Value And &HFF)
            Value >>= 8
        Next
        Return iResults
    End Function

    Public Function SwapValue(ByVal Value As Short) As Short
        Dim sResults As Short = 0
        Dim i As Integer

        For i = 0 To 1
            sResults <<= 8
            sResults = sResults Or (Value And &HFF)
            Value >>= 8
        Next
        Return sResults
    End Function

    ''' <summary>
    ''' Query, SendGNetCMD and OnDataReceive copy this once per call, so a change made from an
    ''' OnMonitor handler takes effect from the next call.
    ''' </summary>
    Public Property CommMonitorType() As CommMonitorTypeConstants
        Get
            Return m_iCommMonitorType
        End Get
        Set(ByVal value As CommMonitorTypeConstants)
            m_iCommMonitorType = value
        End Set
    End Property

    Public Property Break() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Suspends Data Transmission.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.BreakState
        End Get
        Set(ByVal Value As Boolean)
            ' Errors are not thrown here: the setter records IDS_GNET_ERR_UNKNOWN and the
            ' exception for GNetErrorCode and GNetErrorCodeStr, as several setters below also do.
            m_oLastError = Nothing
            Try
                m_oSerialPort.BreakState = Value
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns the value cached by the PinChanged handler, not a fresh read of the line, so it
    ''' stays False until the first CD change is reported.
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Checks for Presence of DCD signal.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_bCDHolding
        End Get
    End Property

    ''' <summary>
    ''' Code stored just before OnComm is raised; it keeps that value until the next comm event.
    ''' </summary>
    Public ReadOnly Property CommEvent() As CommEventConstants
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Returns about comminication Error.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_iCommEvent
        End Get
    End Property

    Public Property CommPort() As Short
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Return the Communications Port.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Dim sResults As Short = -1
            Dim szPortName As String = m_oSerialPort.PortName

            ' A name such as 'COM5:' gives 5; a name that does not start with COM gives -1.
            If szPortName.Substring(0, 3) = "COM" Then
                szPortName = szPortName.Replace(":", "")
                sResults = Convert.ToInt16(szPortName.Substring(3))
            End If

            Return sResults
        End Get
        Set(ByVal Value As Short)
            ' The port is closed first, and if it is still open the name is left unchanged.
            ' Format(5, "COM0") yields 'COM5', since C, O and M are copied literally and 0 is the
            ' digit placeholder.
            PortOpen = False
            If m_oSerialPort.IsOpen = False Then
                m_oSerialPort.PortName = Format(Value, "COM0")
            End If
        End Set
    End Property

    Public Property PortName() As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Return the Communications Port.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.PortName
        End Get
        Set(ByVal Value As String)
            Dim iPos As Integer

            m_oLastError = Nothing
            ' Everything from the first ':' on is dropped, so 'COM3:' becomes 'COM3'; the port is
            ' then closed before the rename.
            iPos = InStr(Value, ":")
            If iPos > 0 Then
                Value = Strings.Left(Value, iPos - 1)
            End If
            PortOpen = False
            Try
                m_oSerialPort.PortName = Value
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Checks for Presence of CTS signal.  This signal implies a
        '//  Asynchronous of Nondata Terminal device is ready for data exchange.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_bCTSHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Checks for Presence of DSR signal.  This signal is used to verify status of the OtherDevice.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_bDSRHolding
        End Get
    End Property

    Public Property DTREnable() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enables/Disables Data Terminal Ready signal.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.DtrEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.DtrEnable = Value
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public Property Handshaking() As HandshakeConstants
        '/////////////////////////////////////////////////////////////////////////////////////////////
        '// Selects the Handshaking Protocol.
        '/////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_iHandshaking
        End Get
        Set(ByVal Value As HandshakeConstants)
            ' Unlike most setters here, an exception from SerialPort reaches the caller, and the
            ' stored value does not change.
            m_oSerialPort.Handshake = CType(Value, Handshake)
            m_iHandshaking = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter first drains bytes waiting in the driver through OnDataReceive, so the count
    ''' includes data that no posted event has handled yet. It counts only bytes outside frames.
    ''' </summary>
    Public Property InBufferCount() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Returns the number of characters in the Receive Buffer or clears the Receive Buffer.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Try
                With m_oSerialPort
                    If .IsOpen Then
                        If .BytesToRead > 0 Then
                            OnDataReceive()
                        End If
                    End If
                End With
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
            Return m_oRxBuffer.GetSize
        End Get
        Set(ByVal Value As Integer)
            Try
                ' Only 0 has an effect: it discards the driver's input and also empties
                ' m_oRxBuffer, even when the port is closed.
                If Value = 0 Then
                    If m_oSerialPort.IsOpen Then
                        m_oSerialPort.DiscardInBuffer()
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                        m_oLastError = Nothing
                    End If
                    m_oRxBuffer.Clear()
                End If
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public Property InBufferSize() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns the Size (Max 32Kb) of the Receive Buffer.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_iInBufferSize
        End Get
        Set(ByVal Value As Integer)
            ' Applying a new size to an open port closes and reopens it, which also empties every
            ' receive buffer and resets the parser.
            If m_oSerialPort.IsOpen Then
                PortOpen = False
                m_iInBufferSize = Value
                PortOpen = True
            Else
                m_iInBufferSize = Value
            End If
        End Set
    End Property

    Public Property InputTimeout() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns the Read Timeout.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.ReadTimeout
        End Get
        Set(ByVal Value As Integer)
            Try
                m_oSerialPort.ReadTimeout = Value
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Drains pending bytes through OnDataReceive, then removes data from m_oRxBuffer: everything
    ''' when InputLen is 0, otherwise at most InputLen bytes. An empty buffer gives Nothing in
    ''' either mode. Example: with 3 bytes buffered and InputLen 10, the binary form returns a
    ''' 3-byte array.
    ''' </summary>
    Public ReadOnly Property Input() As Object
        Get
            Dim oResults As Object = Nothing
            m_oLastError = Nothing
            Try
                With m_oSerialPort
                    If .IsOpen Then
                        If .BytesToRead > 0 Then
                            OnDataReceive()
                        End If
                    End If
                End With
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
            Try
                If InputMode = InputModeConstants.comInputModeBinary Then
                    Dim bTemp() As Byte = Nothing

                    If m_iInputLen = 0 Then
                        m_oRxBuffer.Take(bTemp)
                    Else
                        ' Take would size a Nothing array to the whole buffer.
                        If m_iInputLen < m_oRxBuffer.GetSize Then ReDim bTemp(m_iInputLen - 1)
                        m_oRxBuffer.Take(bTemp, 0, m_iInputLen)
                    End If
                    oResults = bTemp
                Else
                    Dim szTemp As String = Nothing

                    If m_iInputLen = 0 Then
                        m_oRxBuffer.Take(szTemp)
                    Else
                        ' Takes min(InputLen, buffered) bytes and decodes them as ASCII.
                        m_oRxBuffer.Take(szTemp, m_iInputLen)
                    End If
                    oResults = szTemp
                End If
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
            Return oResults
        End Get

    End Property

    ''' <summary>
    ''' 0 means Input returns everything that is buffered.
    ''' </summary>
    Public Property InputLen() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns the number of characters read by Input.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_iInputLen
        End Get
        Set(ByVal Value As Integer)
            m_iInputLen = Value
        End Set
    End Property

    Public Property NullDiscard() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns whether Null characters are discarded.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.DiscardNull
        End Get
        Set(ByVal Value As Boolean)
            m_oSerialPort.DiscardNull = Value
        End Set
    End Property


    ''' <summary>
    ''' The getter reads the driver's pending output count; assigning 0 discards that output, and
    ''' other values do nothing.
    ''' </summary>
    Public Property OutBufferCount() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Return the number of characters in the Transmit Buffer or clears the Transmit Buffer.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.BytesToWrite
        End Get
        Set(ByVal Value As Integer)
            Try
                If Value = 0 Then
                    If m_oSerialPort.IsOpen Then
                        m_oSerialPort.DiscardOutBuffer()
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                        m_oLastError = Nothing
                    End If
                End If
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public Property OutBufferSize() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns the Size (Max 32Kb) of the Transmit Buffer.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_iOutBufferSize
        End Get
        Set(ByVal Value As Integer)
            If m_oSerialPort.IsOpen Then
                PortOpen = False
                m_iOutBufferSize = Value
                PortOpen = True
            Else
                m_iOutBufferSize = Value
            End If
        End Set
    End Property

    Public Property OutputTimeout() As Integer
        Get
            Return m_oSerialPort.WriteTimeout
        End Get
        Set(ByVal Value As Integer)
            Try
                m_oSerialPort.WriteTimeout = Value
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Accepts a Byte(), a String (sent as ASCII) or a single Byte; a value of any other type sends
    ''' nothing and records no error. The write blocks for up to the port's write timeout.
    ''' </summary>
    Public WriteOnly Property Output() As Object
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Writes a Stirng to the Output Buffer.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Set(ByVal Value As Object)
            Dim bBuf() As Byte = Nothing
            Dim bRet As Boolean = True

            m_oLastError = Nothing

            If TypeOf Value Is Byte() Then
                bBuf = CType(Value, Byte())
            ElseIf TypeOf Value Is String Then
                bBuf = m_oEncode.GetBytes(CType(Value, String))
            ElseIf TypeOf Value Is Byte Then
                ReDim bBuf(0)
                bBuf(0) = CType(Value, Byte)
            Else
                bRet = False
            End If

            If m_oSerialPort.IsOpen Then
                Try
                    If bRet Then
                        m_oSerialPort.Write(bBuf, 0, bBuf.Length)
                        ' For a Byte() value the monitor handler receives the caller's own array,
                        ' not a copy.
                        If (m_iCommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                            RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bBuf)
                        End If
                    End If
                Catch ex As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = ex
                End Try
            Else
                ' With the port closed only the code is set; m_oLastError stays Nothing.
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If
        End Set
    End Property

    Public Property ParityReplace() As Char
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns the Parity-Error Replacement Character.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return Chr(m_oSerialPort.ParityReplace)
        End Get
        Set(ByVal Value As Char)
            m_oSerialPort.ParityReplace = CByte(Asc(Value))
        End Set
    End Property

    Public Property PortOpen() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Opens and Returns the State of the Communications Port.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.IsOpen
        End Get
        Set(ByVal Value As Boolean)
            m_oLastError = Nothing
            Try
                ' Every assignment closes the port first, so setting True on an open port reopens
                ' it, and setting False on a closed port still resets all receive state.
                If m_oSerialPort.IsOpen Then
                    m_oSerialPort.Close()
                    Thread.Sleep(150)
                    m_bIsPortOpen = False
                ElseIf m_bIsPortOpen Then
                    TerminateSerialPort(m_oSerialPort)
                    m_bIsPortOpen = False
                End If
                ' Both buffers and both packet records are emptied, so nothing from before the
                ' close is seen as a reply afterwards.
                m_oGNetBuffer.Clear()
                m_oRxBuffer.Clear()
                m_oGNetBuffer.Clear()
                m_tGNetPlus.bCheckSum = False
                m_tGNetPlus.bReceived = False
                m_tGNetPlus.oPackage.Clear()

                m_tGNet.bCheckSum = False
                m_tGNet.bReceived = False
                m_tGNet.oPackage.Clear()

                If Value Then
                    ' (1024 + 1151) And &HFFFFFF00 = 2048, so the default size gives a 2049-byte
                    ' array.
                    m_bRxBuffer = New Byte((m_iInBufferSize + 1023 + 128) And &HFFFFFF00) {}
                    With m_oSerialPort
                        .Open()
                        m_bIsPortOpen = .IsOpen

                        m_iEnterDataReceived = 0
                        m_iReceiveAction = OnReceivedConstants.OnReceived_None
                        m_bIsOnDataReceived = False
                        ' DataReceived is raised as soon as at least one byte is waiting.
                        .ReceivedBytesThreshold = 1

                        Try
                            ' GNetTimeout reaches the port's timeouts only here, on open.
                            .ReadTimeout = GNetTimeout
                            .WriteTimeout = GNetTimeout
                        Catch ex1 As Exception
                        End Try
                    End With
                End If
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public Property RTSEnable() As Boolean
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Enables/Disables Request To Send signal.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return m_oSerialPort.RtsEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.RtsEnable = Value
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public Property Settings() As String
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets and Returns Speed, parity, data bits, stop bits.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            ' Builds 'baud,P,data,stop', e.g. '19200,N,8,1'; a StopBits value not listed adds no
            ' stop part.
            Dim sbSettings As StringBuilder

            sbSettings = New StringBuilder
            With m_oSerialPort
                sbSettings.Append(.BaudRate)
                Select Case .Parity
                    Case Parity.Even
                        sbSettings.Append(",E,")
                    Case Parity.Mark
                        sbSettings.Append(",M,")
                    Case Parity.None
                        sbSettings.Append(",N,")
                    Case Parity.Odd
                        sbSettings.Append(",O,")
                    Case Parity.Space
                        sbSettings.Append(",S,")
                End Select
                sbSettings.Append(.DataBits)
                Select Case .StopBits
                    Case StopBits.One
                        sbSettings.Append(",1")
                    Case StopBits.OnePointFive
                        sbSettings.Append(",1.5")
                    Case StopBits.Two
                        sbSettings.Append(",2")
                End Select
            End With
            Return sbSettings.ToString()
        End Get
        Set(ByVal Value As String)
            Dim i As Integer
            Dim dValue As Double
            Dim szParam As String
            Dim szTmp() As String

            If Value Is Nothing Then Exit Property
            If Value.Length <= 0 Then Exit Property

            ' Pieces may come in any order. An empty or Nothing value changes nothing, and each
            ' piece is applied to the closed or open port as soon as it is read.
            szTmp = Strings.Split(Value, ",")

            With m_oSerialPort
                For i = 0 To szTmp.Length - 1
                    If Versioned.IsNumeric(szTmp(i)) Then
                        dValue = Convert.ToDouble(szTmp(i))
                        ' Numbers are classified by value, not by position: 1, 1.5 and 2 are stop
                        ' bits, 4 to 8 are data bits, and anything else is the baud rate.
                        ' '9600,E,7,1' sets 9600 baud, even parity, 7 data bits and one stop bit.
                        ' A baud rate of 1, 2 or 4 to 8 cannot be given this way.
                        Select Case dValue
                            Case 1
                                .StopBits = StopBits.One
                            Case 1.5
                                .StopBits = StopBits.OnePointFive
                            Case 2
                                .StopBits = StopBits.Two
                            Case 4 To 8
                                .DataBits = CByte(dValue)
                            Case Else
                                .BaudRate = CInt(dValue)
                        End Select
                    Else
                        ' Non-numeric pieces are matched by their first letter only, so 'Even' and
                        ' 'E' both give even parity; unknown letters are ignored.
                        szParam = Strings.Left(szTmp(i).ToUpper, 1)
                        Select Case szParam
                            Case "E"
                                .Parity = Parity.Even
                            Case "M"
                                .Parity = Parity.Mark
                            Case "N"
                                .Parity = Parity.None
                            Case "O"
                                .Parity = Parity.Odd
                            Case "S"
                                .Parity = Parity.Space
                        End Select
                    End If
                Next
            End With
        End Set
    End Property

    Public Property SThreshold() As Integer
        '//////////////////////////////////////////////////////////////////////////////////////////////
        '// Sets the number of characters sent in Transmit Buffer before OnComm Event is generated.
        '//////////////////////////////////////////////////////////////////////////////////////////////
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
            ' Nothing for this version
        End Set
    End Property

#Region "GNetPlus"
    ''' <summary>
    ''' Bitwise CRC-16 over iLength bytes from iStart, with an iLength of -1 or one that is too
    ''' large meaning the rest of the array. The preset &amp;HFFFF, the reflected polynomial
    ''' &amp;HA001 and the absence of a final XOR are the parameters of the common CRC-16/MODBUS.
    ''' Query stores the result high byte first after the data, and OnDataReceive reads it back in
    ''' that order.
    ''' </summary>
    Private Function GNetCRC16(ByRef bBuffer() As Byte, _
   Optional ByVal iLength As Integer = -1, _
   Optional ByVal iStart As Integer = 0) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim iCRC16 As Integer
        Dim iSize As Integer

        iCRC16 = &HFFFF ' PRESET CRC-16 TO -1
        iSize = bBuffer.Length - iStart
        If (iLength = -1) Or (iLength > iSize) Then
            iLength = iSize
        End If
        For i = iStart To iStart + iLength - 1
            iCRC16 = iCRC16 Xor bBuffer(i)
            For j = 0 To 7
                ' The value never exceeds 16 bits: it starts at &HFFFF, the XOR with each byte
                ' touches only the low 8 bits, and every step shifts right.
                If (iCRC16 And 1) <> 0 Then
                    iCRC16 = (iCRC16 >> 1) Xor &HA001
                Else
                    iCRC16 = iCRC16 >> 1
                End If
            Next
        Next
        Return iCRC16
    End Function

    ''' <summary>
    ''' Sum of the bytes modulo 256, e.g. 'AB' gives 65 + 66 = 131 = &amp;H83. SendGNetCMD sends it
    ''' as two hex digits, and OnDataReceive checks a received line against it.
    ''' </summary>
    Private Function GNetChkSum(ByRef bBuffer() As Byte, _
    Optional ByVal iLength As Integer = -1, _
    Optional ByVal iStart As Integer = 0) As Byte
        Dim i As Integer
        Dim iCheckSum As Integer
        Dim iSize As Integer

        iSize = (bBuffer.Length - iStart)
        If (iLength = -1) Or (iLength > iSize) Then
            iLength = iSize
        End If
        For i = iStart To iStart + iLength - 1
            iCheckSum += bBuffer(i)
            iCheckSum = iCheckSum And &HFF
        Next

        Return CType(iCheckSum, Byte)
    End Function

    ''' <summary>
    ''' Queues a WM_GNET_EVENT carrying the code in WParam, so the SerialPort handlers below never
    ''' run parsing or raise events themselves; the code is acted on later in m_oWinMsg_WindowProc.
    ''' </summary>
    Private Sub PostCommEvent(ByVal iCommEvent As CommEventConstants)
        Dim oMsg As New Message

        With oMsg
            .HWnd = CType(m_oWinMsg.HWnd, System.IntPtr)
            .Msg = clsWinMsg.WM_GNET_EVENT
            .WParam = New IntPtr(CInt(iCommEvent))
        End With
        m_oWinMsg.PostMessage(oMsg)
    End Sub

    ''' <summary>
    ''' SerialPort raises this on a thread-pool thread. Parsing is deferred to the window's thread
    ''' by posting comEvReceive.
    ''' </summary>
    Private Sub m_oSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles m_oSerialPort.DataReceived
        PostCommEvent(CommEventConstants.comEvReceive)
    End Sub

    Private Sub m_oSerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles m_oSerialPort.ErrorReceived
        Select Case e.EventType
            Case SerialError.Frame
                PostCommEvent(CommEventConstants.comEventFrame)
            Case SerialError.Overrun
                PostCommEvent(CommEventConstants.comEventOverrun)
            Case SerialError.RXOver
                PostCommEvent(CommEventConstants.comEventRxOver)
            Case SerialError.RXParity
                PostCommEvent(CommEventConstants.comEventRxParity)
            Case SerialError.TXFull
                PostCommEvent(CommEventConstants.comEventTxFull)
        End Select
    End Sub

    Private Sub m_oSerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles m_oSerialPort.PinChanged
        Select Case e.EventType
            ' Break changes are matched here so that they raise nothing.
            Case SerialPinChange.Break
            Case SerialPinChange.CDChanged
                m_bCDHolding = m_oSerialPort.CDHolding
                PostCommEvent(CommEventConstants.comEvCD)
            Case SerialPinChange.CtsChanged
                m_bCTSHolding = m_oSerialPort.CtsHolding
                PostCommEvent(CommEventConstants.comEvCTS)
            Case SerialPinChange.DsrChanged
                m_bDSRHolding = m_oSerialPort.DsrHolding
                PostCommEvent(CommEventConstants.comEvDSR)
            Case SerialPinChange.Ring
                ' The ring flag is flipped on each ring change rather than read from the port.
                m_bRingHolding = Not m_bRingHolding
                PostCommEvent(CommEventConstants.comEvRing)
        End Select
    End Sub

    ''' <summary>
    ''' Both wait loops check these flags. Query and SendGNetCMD clear their own flag on entry, so a
    ''' cancel counts only while a command is waiting, typically from a handler run by their
    ''' DoEvents calls.
    ''' </summary>
    Public Sub GNetCancel()
        m_bGNet_Cancel = True
        m_bGNetPlus_Cancel = True
    End Sub

    Public ReadOnly Property GNetBusy() As Boolean
        Get
            ' True while any Query or SendGNetCMD is in progress, including one whose DoEvents is
            ' running the caller's handlers.
            Return (m_iBusy <> 0)
        End Get
    End Property

    Public Property GNetPlusBufferSize() As Integer
        Get
            Return m_iGNetPlusBufferSize
        End Get
        Set(ByVal value As Integer)
            ' Values from 1 to 255 are kept; anything else reverts to 128.
            Select Case value
                Case 1 To 255
                    m_iGNetPlusBufferSize = value
                Case Else
                    m_iGNetPlusBufferSize = GNETPLUS_DEFAULT_PACKAGE_SIZE
            End Select
        End Set
    End Property

    Public Property GNetRetry() As Integer
        Get
            Return m_iGNetRetry
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 1 through 10, so at least one attempt is always made.
            If value < 1 Then
                m_iGNetRetry = 1
            ElseIf value > 10 Then
                m_iGNetRetry = 10
            Else
                m_iGNetRetry = value
            End If
        End Set
    End Property

    Public Function Query(ByVal bFunction As Byte) As Boolean
        Return Query(bFunction, CType(Nothing, Byte()))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bBuf(0) As Byte

        bBuf(0) = Param
        Return Query(bFunction, bBuf)
    End Function

    ''' <summary>
    ''' Numeric parameters are sent in BitConverter's machine order, low byte first on x86 and x64;
    ''' the string form sends ASCII bytes.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return Query(bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return Query(bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return Query(bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return Query(bFunction, m_oEncode.GetBytes(Param))
    End Function

    ''' <summary>
    ''' Sends one binary command and waits for its reply. The frame is SOH, the current address,
    ''' bFunction, the length, the data and a CRC-16. It returns True only for a CRC-valid ACK
    ''' reply. For any CRC-valid reply it adopts the reply's address and stores the reply's data in
    ''' m_oGNetPlusReply; a NAK reply's data becomes the error code.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByRef Params() As Byte, _
     Optional ByVal iLength As Integer = -1, _
     Optional ByVal iStart As Integer = 0) As Boolean
        Dim iErrorCode As Integer
        Dim iAttempt As Integer
        Dim bQuery() As Byte
        Dim bSend() As Byte
        Dim bResults As Boolean = False

        m_iBusy += 1
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
        m_oLastError = Nothing

        If m_oSerialPort.IsOpen Then
            m_bGNetPlus_Cancel = False
            ' The mode bit refuses a second Query while one is already waiting, which can happen
            ' through DoEvents re-entry; that caller gets WAITCMDDONE. The bit is cleared at the
            ' end on every path past this test.
            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) = 0 Then
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus
                If Params Is Nothing Then
                    iLength = 0
                    iStart = 0
                ElseIf iStart >= Params.Length Then
                    iLength = 0
                    iStart = 0
                Else
                    If iLength = -1 Then iLength = Params.Length
                    If (iStart + iLength) > Params.Length Then
                        iLength = Params.Length - iStart
                    End If
                End If
                ' The length field is one byte, so longer data is cut to its low 8 bits: 300 bytes
                ' would send 44.
                iLength = iLength And &HFF

                ' 6 + iLength bytes. With no data the frame is SOH, address, function, 00, CRC
                ' high, CRC low.
                ReDim bQuery(5 + iLength)
                bQuery(GNETPACKAGE_ADDR) = GNet_SOH
                bQuery(GNETPACKAGE_ADDR + 1) = m_bCurAddr
                bQuery(GNETPACKAGE_FUNCTION + 1) = bFunction
                bQuery(GNETPACKAGE_LENGTH + 1) = CByte(iLength)
                If iLength > 0 Then
                    Array.Copy(Params, iStart, bQuery, GNETPACKAGE_DATA + 1, iLength)
                End If

                Dim iCommMonitorType As CommMonitorTypeConstants
                ' The CRC covers address, function, length and data, but not SOH.
                Dim iCRC16 As Integer = GNetCRC16(bQuery, iLength + 3, 1)
                bQuery(4 + iLength) = CByte(iCRC16 >> 8)
                bQuery(4 + iLength + 1) = CByte(iCRC16 And &HFF)

                iCommMonitorType = m_iCommMonitorType
                Dim iCount As Integer
                Dim iLastTimeout As Integer
                Dim iCheckTimeout As Integer
                Dim iSize As Integer
                ' Each attempt clears the received flag, asks the parser to resync, writes the
                ' whole frame and waits. The first non-event frame to complete after the write is
                ' taken as the reply, whatever its address.
                For iAttempt = 1 To m_iGNetRetry
                    m_tGNetPlus.bReceived = False
                    m_bReSyncGNetPackage = True
                    If m_oSerialPort.IsOpen = False Then Exit For
                    Try
                        m_oSerialPort.Write(bQuery, 0, bQuery.Length)
                        If iCommMonitorType <> CommMonitorTypeConstants.comMonitorNone Then
                            ' One array the size of the frame serves both monitor kinds, filled
                            ' again before each raise.
                            ReDim bSend(iLength + 5)
                            If (iCommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                                Array.Copy(bQuery, bSend, bQuery.Length)
                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                                        CommMonitorEventConstants.comEvOutput, bSend)
                            End If
                            If (iCommMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
                                Array.Copy(bQuery, bSend, bQuery.Length)
                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNetPlus, _
                                        CommMonitorEventConstants.comEvOutput, bSend)
                            End If
                            bSend = Nothing
                        End If
                    Catch ex As Exception
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        m_oLastError = ex
                        Exit For
                    End Try
                    ' The window is GNetTimeout milliseconds measured from the write; the Abs
                    ' keeps the test working when TickCount wraps to negative.
                    iLastTimeout = Environment.TickCount
                    iCheckTimeout = GNetTimeout
                    iCount = m_iDataReceivedCount
                    While (Math.Abs(Environment.TickCount - iLastTimeout) <= iCheckTimeout) _
                            AndAlso (m_bGNetPlus_Cancel = False)
                        Thread.Sleep(1)
                        Try
                            With m_oSerialPort
                                If .IsOpen Then
                                    If .BytesToRead > 0 Then
                                        OnDataReceive()
                                    End If
                                End If
                            End With
                        Catch ex As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = ex
                        End Try

                        ' Each run of OnDataReceive, here or from a posted receive event, bumps
                        ' the counter and restarts the window, so a reply arriving in pieces is
                        ' waited for as long as no gap between pieces reaches GNetTimeout.
                        If iCount <> m_iDataReceivedCount Then
                            iLastTimeout = Environment.TickCount
                            iCount = m_iDataReceivedCount
                        Else
                            ' DoEvents runs only when nothing new arrived. It lets posted messages
                            ' and the caller's UI handlers run, including GNetCancel and
                            ' re-entrant calls.
                            Application.DoEvents()
                        End If
                        ' Exit For leaves the retry loop, not just the While, so a completed frame
                        ' ends all attempts whether or not its CRC was good.
                        If m_tGNetPlus.bReceived Then Exit For
                    End While

                    If m_bGNetPlus_Cancel Then Exit For
                    ' A 50 ms pause separates attempts; none follows the last.
                    If iAttempt < m_iGNetRetry Then
                        Thread.Sleep(50)
                    End If
                Next
                ' A cancel wins over everything else. A completed frame is judged next, by CRC and
                ' then by function byte, and no frame at all means a timeout or, if the port has
                ' closed, PORTCLOSE.
                If m_bGNetPlus_Cancel Then
                    bResults = False
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf m_tGNetPlus.bReceived Then
                    If m_tGNetPlus.bCheckSum Then
                        ' Adopting the reply's address sends later queries there; Polling and
                        ' SetSlaveAddr rely on this.
                        m_bCurAddr = m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_ADDR)
                        m_oGNetPlusReply.Clear()
                        ' The reply's data, ACK or NAK, is copied into m_oGNetPlusReply; a frame
                        ' with no data leaves it empty.
                        iSize = m_tGNetPlus.oPackage.GetSize() - GNETPACKAGE_NODATASIZE
                        If iSize > 0 Then
                            m_oGNetPlusReply.AllocMem(iSize)
                            m_tGNetPlus.oPackage.GNetCopyTo(m_oGNetPlusReply.Buffer, m_oGNetPlusReply.LBound, iSize)
                        End If
                        If m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_FUNCTION) = GNet_ACK Then
                            bResults = True
                        ElseIf m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_FUNCTION) = GNet_NAK Then
                            ' The error code is read from the first up to four data bytes, low
                            ' byte first. A NAK with the single data byte 03 gives 03 00 00 00,
                            ' i.e. 3, IDS_MF_ERR_EMPTY.
                            m_tGNetPlus.oPackage.GNetCopyTo(iErrorCode)
                            m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        End If
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                    End If
                Else
                    If m_oSerialPort.IsOpen Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                    End If
                End If
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask
            Else ' The GNetPlus CMD is running
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        End If
        m_iBusy -= 1
        Return bResults
    End Function

    ''' <summary>
    ''' Turns a False result into LOSTBYTE only when no other error is recorded and the LostByte
    ''' flag of m_tGNetPlus.oPackage, set by the GNetCopyTo calls on that package, is on. It returns
    ''' bResult unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal bResult As Boolean) As Boolean
        If (bResult = False) And _
        (m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK) And _
        (m_tGNetPlus.oPackage.LostByte = True) Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Reads the stored reply data from its start without consuming it, so repeated calls see the
    ''' same bytes; the numeric forms decode low byte first on x86 and x64.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value() As Byte, _
            Optional ByVal iLength As Integer = -1, _
            Optional ByVal iStart As Integer = 0) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value, iStart, iLength))
    End Function

    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValueSize() As Integer
        Return m_oGNetPlusReply.GetSize
    End Function

    ''' <summary>
    ''' Sends function 0 to Addr. On success it returns the first two data bytes as a Short and
    ''' takes data byte 1 as the device's maximum chunk size; 0, or a reply shorter than two bytes,
    ''' means 128. Example: data 05 40 gives &amp;H4005 = 16389 and a limit of 64. On failure the
    ''' previous address is restored and -1 is returned.
    ''' </summary>
    Public Function Polling(ByVal Addr As Byte) As Short
        Dim bCurrentAddr As Byte
        Dim sResults As Short = -1
        Dim bGNetPlusData() As Byte
        bCurrentAddr = m_bCurAddr
        m_bCurAddr = Addr
        If Query(&H0) = True Then
            sResults = 0
            CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(sResults))
            If m_oGNetPlusReply.GetSize() > 1 Then
                ReDim bGNetPlusData(1)
                m_oGNetPlusReply.CopyTo(bGNetPlusData)
                m_iMaxGNetPlusBufferSize = bGNetPlusData(1)
                If m_iMaxGNetPlusBufferSize = 0 Then
                    '// MCU的BUFFER最高有255個BYTE
                    m_iMaxGNetPlusBufferSize = GNETPLUS_DEFAULT_PACKAGE_SIZE
                End If
            Else
                m_iMaxGNetPlusBufferSize = GNETPLUS_DEFAULT_PACKAGE_SIZE
            End If
        Else
            m_bCurAddr = bCurrentAddr
        End If
        Return sResults
    End Function

    ''' <summary>
    ''' Function 1. The reply data is decoded as ASCII, and one trailing NUL is removed. Nothing is
    ''' returned when the query fails.
    ''' </summary>
    Public Function GetVersion() As String
        Dim szVersion As String = Nothing
        Dim cLast As Char
        If Query(&H1) Then
            m_tGNetPlus.oPackage.GNetCopyTo(szVersion)
            ' Concatenating Nothing turns a Nothing result into an empty string, so the Length
            ' check below never meets a null.
            szVersion += CType(Nothing, String)
            Try
                If szVersion.Length > 0 Then
                    cLast = CType(szVersion.Substring(szVersion.Length - 1, 1), Char)
                    If cLast = Chr(0) Then
                        szVersion = szVersion.Remove(szVersion.Length - 1, 1)
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Return szVersion
    End Function

    Public Property CurrentSlaveAddr() As Byte
        Get
            Return m_bCurAddr
        End Get
        Set(ByVal value As Byte)
            m_bCurAddr = value
        End Set
    End Property

    ''' <summary>
    ''' Function 2 with the new address. Success also requires that the reply came from that
    ''' address, since Query has just copied the reply's address into m_bCurAddr.
    ''' </summary>
    Public Function SetSlaveAddr(ByVal Addr As Byte) As Boolean
        Dim bResult As Boolean = False
        If Query(&H2, Addr) Then
            If m_bCurAddr = Addr Then
                bResult = True
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Function 8. It needs at least seven data bytes; a shorter reply records LOSTBYTE and returns
    ''' False with dtValue unchanged.
    ''' </summary>
    Public Function GetDateTime(ByRef dtValue As DateTime) As Boolean
        Dim bResult As Boolean = False
        If Query(&H8) = True Then
            Dim bTime() As Byte
            ReDim bTime(GNETTIME_YEAR)
            If CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(bTime)) Then
                ' Each byte is printed in hex, which for these values gives its decimal digits,
                ' e.g. &H59 prints as '59'. The year adds &H2000 to its byte first, so year bytes
                ' &H00 to &H99 print as 2000 to 2099.
                Dim szDateTime As String = Hex(&H2000 + bTime(GNETTIME_YEAR)) + "/" + _
                                       Hex(bTime(GNETTIME_MONTH)) + "/" + _
                                       Hex(bTime(GNETTIME_DAY)) + " " + _
                                       Hex(bTime(GNETTIME_HOUR)) + ":" + _
                                       Hex(bTime(GNETTIME_MINUTE)) + ":" + _
                                       Hex(bTime(GNETTIME_SECOND))
                ' Convert.ToDateTime parses the text using the current culture's rules; text it
                ' cannot parse throws to the caller.
                dtValue = Convert.ToDateTime(szDateTime)
                bResult = True
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Function 7 with the seven-byte block. Years outside 2000 to 2099 cannot be encoded in one
    ''' byte and are rejected with OUTOFSIZE before anything is sent.
    ''' </summary>
    Public Function SetDateTime(ByRef dtValue As DateTime) As Boolean
        Dim bResult As Boolean = False
        Dim bTime() As Byte
        ReDim bTime(GNETTIME_YEAR)
        Dim iYear As Integer = Year(dtValue)
        If iYear >= 2000 AndAlso iYear <= 2099 Then
            ' Val('&H' & n) reads the decimal digits of n as hex, e.g. 45 becomes &H45 = 69; this
            ' is the inverse of GetDateTime's printing.
            bTime(GNETTIME_YEAR) = CByte(Val("&H" & (Year(dtValue) - 2000)))
            bTime(GNETTIME_MONTH) = CByte(Val("&H" & Month(dtValue)))
            bTime(GNETTIME_DAY) = CByte(Val("&H" & Microsoft.VisualBasic.Day(dtValue)))
            ' The weekday is counted from Sunday as 1 to Saturday as 7.
            bTime(GNETTIME_DAYOFWEEK) = CByte(Val("&H" & Weekday(dtValue, FirstDayOfWeek.Sunday)))
            bTime(GNETTIME_HOUR) = CByte(Val("&H" & Hour(dtValue)))
            bTime(GNETTIME_MINUTE) = CByte(Val("&H" & Minute(dtValue)))
            bTime(GNETTIME_SECOND) = CByte(Val("&H" & Second(dtValue)))
            If Query(&H7, bTime) Then

                bResult = True
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' The typed forms read 1, 2, 4 or 8 bytes into m_oGNetPlusReply through the array form below,
    ''' then decode them low byte first on x86 and x64.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Byte) As Boolean
        Dim bResults As Boolean = False

        If GetRegister(iAddr, CType(Nothing, Byte()), 1, 0) Then
            bResults = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If

        Return bResults
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Short) As Boolean
        Dim bResults As Boolean = False

        If GetRegister(iAddr, CType(Nothing, Byte()), 2, 0) Then
            bResults = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If

        Return bResults
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Integer) As Boolean
        Dim bResults As Boolean = False

        If GetRegister(iAddr, CType(Nothing, Byte()), 4, 0) Then
            bResults = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If

        Return bResults
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Long) As Boolean
        Dim bResults As Boolean = False

        If GetRegister(iAddr, CType(Nothing, Byte()), 8, 0) Then
            bResults = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If

        Return bResults
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String) As Boolean
        Dim bResults As Boolean = False
        Dim iLen As Integer

        ' The number of bytes read is the current length of the string passed in, so pass a string
        ' of the wanted length; Nothing or an empty string fails with OUTOFSIZE.
        If Value Is Nothing Then iLen = 0 Else iLen = Value.Length
        If GetRegister(iAddr, CType(Nothing, Byte()), iLen, 0) Then
            bResults = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If

        Return bResults
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String, _
            ByVal iLength As Integer) As Boolean
        Dim bResults As Boolean = False

        If GetRegister(iAddr, CType(Nothing, Byte()), iLength, 0) Then
            bResults = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If

        Return bResults
    End Function

    ''' <summary>
    ''' Reads iRegLen bytes starting at register address iAddr, chunk by chunk. The result is
    ''' all-or-nothing: Value (at iStart, when given) and m_oGNetPlusReply are written only when
    ''' every chunk succeeded. An iRegLen of -1 means Value's length; a length of zero or less fails
    ''' with OUTOFSIZE.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, _
        ByRef Value() As Byte, _
        Optional ByVal iRegLen As Integer = -1, _
        Optional ByVal iStart As Integer = 0) As Boolean
        Dim bSend() As Byte = New Byte(2) {}
        Dim bResult As Boolean = False
        Dim oCache As New ByteBuffer
        Dim j As Integer
        Dim i As Integer
        Dim k As Integer
        Dim iAddress As Integer

        If iRegLen = -1 And Not Value Is Nothing Then
            iRegLen = Value.Length
        End If
        If iRegLen > 0 Then
            oCache.AllocMem(iRegLen)
            bResult = True
            j = m_iGNetPlusBufferSize
            If j > m_iMaxGNetPlusBufferSize Then
                j = m_iMaxGNetPlusBufferSize
            End If
            ' Chunks are the smaller of GNetPlusBufferSize and the device limit. 300 bytes with
            ' 128-byte chunks become requests for 128, 128 and 44 bytes at iAddr, iAddr + 128 and
            ' iAddr + 256.
            For i = 0 To iRegLen - 1 Step j
                k = iRegLen - i
                If k > j Then
                    k = j
                End If
                iAddress = iAddr + i
                ' The address goes out high byte first in two bytes, so only its low 16 bits are
                ' sent: &H1234 becomes 12 34.
                bSend(0) = CType((iAddress >> 8) And &HFF, Byte)
                bSend(1) = CType(iAddress And &HFF, Byte)
                bSend(2) = CType(k And &HFF, Byte)
                If Query(&H9, bSend) Then
                    ' Each reply's data lands in oCache at offset i; a reply carrying fewer than k
                    ' bytes fails the copy and stops the loop.
                    If CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(oCache.Buffer, i, k)) Then
                        '// Nothing.
                    Else
                        bResult = False
                        Exit For
                    End If
                Else
                    '// Query Error
                    bResult = False
                    Exit For
                End If
            Next
            ' All chunks succeeded. Only now are the caller's array and m_oGNetPlusReply filled.
            If bResult Then '// Mean All data are read successful.
                If Value IsNot Nothing Then
                    oCache.CopyTo(Value, iStart, iRegLen)
                End If
                m_oGNetPlusReply.Clear()
                '// To Copy The Buffer to the Global Variables, m_oGNetPlusReply.
                m_oGNetPlusReply.Append(oCache.Buffer, oCache.LBound, oCache.GetSize)
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Byte) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Short) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Integer) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Long) As Boolean
        Return SetRegister(iAddr, BitConverter.GetBytes(Value))
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As String) As Boolean
        Return SetRegister(iAddr, m_oEncode.GetBytes(Value))
    End Function

    ''' <summary>
    ''' Writes iRegLen bytes from Value at iStart to register address iAddr using function &amp;HA,
    ''' chunk by chunk, stopping at the first failed Query. The result is True only when the last
    ''' chunk sent succeeded. A length of zero or less fails with OUTOFSIZE. The caller's array is
    ''' copied into oCache and never changed.
    ''' </summary>
    Public Function SetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, _
           Optional ByVal iRegLen As Integer = -1, _
           Optional ByVal iStart As Integer = 0) As Boolean
        Dim i As Integer
        Dim bResult As Boolean = False
        Dim iChunkSize As Integer
        Dim oCache As New ByteBuffer
        Dim bSend() As Byte = New Byte(1) {}
        Dim iAddress As Integer
        Dim k As Integer
        Dim iChunkStart As Integer

        If iRegLen = -1 And Not Value Is Nothing Then iRegLen = Value.Length

        If iRegLen > 0 Then
            iChunkSize = m_iGNetPlusBufferSize
            ' Each frame's data starts with a two-byte address, so a chunk holds at most the
            ' device limit minus 2 data bytes: 126 with the defaults of 128.
            If iChunkSize > (m_iMaxGNetPlusBufferSize - 2) Then iChunkSize = (m_iMaxGNetPlusBufferSize - 2)
            ' Two placeholder bytes go in front of the data, where the first chunk's address will
            ' be written.
            oCache.Append(bSend)
            oCache.Append(Value, iStart, iRegLen)
            For i = 0 To iRegLen - 1 Step iChunkSize
                k = iRegLen - i
                If k > iChunkSize Then k = iChunkSize

                iAddress = iAddr + i
                If oCache.GetSize = 0 Then
                    bResult = False
                    Exit For
                End If
                ' Each chunk overwrites the two bytes just before its data with its address and is
                ' sent straight from the cache. Example: data D0 to D4 in chunks of 3 gives the
                ' cache [a a D0 D1 D2 D3 D4]. The first frame is addr, D0, D1, D2. DumpBuffer(3)
                ' then moves LBound to 3, so D1 and D2, already sent, become the next address, and
                ' the second frame is addr + 3, D3, D4.
                iChunkStart = oCache.LBound
                oCache.Buffer(iChunkStart) = CType((iAddress >> 8) And &HFF, Byte)
                oCache.Buffer(iChunkStart + 1) = CType(iAddress And &HFF, Byte)
                bResult = Query(&HA, oCache.Buffer, k + 2, iChunkStart)
                If bResult = False Then
                    Exit For
                End If
                oCache.DumpBuffer(iChunkSize)
            Next
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Function &amp;HB. The count is read big-endian from the data through GNetRevCopyTo; -1 means
    ''' the query failed.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        Dim iResults As Integer = -1
        If Query(&HB) Then
            CheckLostByte(m_tGNetPlus.oPackage.GNetRevCopyTo(iResults))
        End If
        Return iResults
    End Function

    Public Function GetFirstRecord() As Boolean
        Return Query(&HC)
    End Function

    ''' <summary>
    ''' Function &amp;HC. The record is the reply data, copied out through GetReplyValue; the result
    ''' returned is Query's, not that of the copy.
    ''' </summary>
    Public Function GetFirstRecord(ByRef Value As String) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HC)
        If bResult Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function

    Public Function GetFirstRecord(ByRef Value() As Byte, _
          Optional ByVal iLength As Integer = -1, _
          Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HC)
        If bResult Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function

    Public Function GetNextRecord() As Boolean
        Return Query(&HD)
    End Function

    ''' <summary>
    ''' Function &amp;HD, returned the same way as GetFirstRecord.
    ''' </summary>
    Public Function GetNextRecord(ByRef Value As String) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HD)
        If bResult Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function

    Public Function GetNextRecord(ByRef Value() As Byte, _
            Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HD)
        If bResult Then
            GetReplyValue(Value, iLength, iStart)
        End If
        Return bResult
    End Function

    Public Function EraseRecords() As Boolean
        Return Query(&HE)
    End Function

    Public Function RecoverRecords() As Boolean
        Return Query(&H10)
    End Function

    ''' <summary>
    ''' The string is sent as ASCII bytes.
    ''' </summary>
    Public Function AddRecord(ByVal Value As String) As Boolean
        Return AddRecord(m_oEncode.GetBytes(Value))
    End Function

    ''' <summary>
    ''' Function &amp;HF with the given bytes as data. Nothing or an empty range fails with
    ''' OUTOFSIZE without sending.
    ''' </summary>
    Public Function AddRecord(ByRef Value() As Byte, _
            Optional ByVal iLength As Integer = -1, _
            Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = False
        If Value Is Nothing Then
            iLength = 0
        ElseIf iLength = -1 Then
            iLength = Value.Length
        End If

        If iLength > 0 Then
            bResult = Query(&HF, Value, iLength, iStart)
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bResult
    End Function

    Public Function Reset() As Boolean
        Return Query(&H1E)
    End Function

    Public Function GoToISP() As Boolean
        Return Query(&H1F)
    End Function
#End Region

#Region "GNet"
    ''' <summary>
    ''' Turns a port arrival or removal broadcast into a deferred OnPort event with the name rebuilt
    ''' as 'COMn'. It runs on the window's thread from the real message loop.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub m_oWinMsg_DeviceChange(ByVal szDevice As String, ByVal iAction As clsWinMsg.DeviceChangeConstants) Handles m_oWinMsg.DeviceChange
        Dim szPortDevice As String
        Dim iPortNumber As Integer

        If Mid(szDevice, 1, 3) = "COM" Then
            szPortDevice = szDevice.Replace(":", "")
            iPortNumber = Convert.ToInt32(szPortDevice.Substring(3))

            If iAction = clsWinMsg.DeviceChangeConstants.DBT_DEVICEARRIVAL Then
                PostEvent(clsPostEvent.PostEventConstants.OnPortEvent, _
                    CommPortEventConstants.comEvPlugin, Format(iPortNumber, "COM0"))
            ElseIf iAction = clsWinMsg.DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE Then
                ' When the removed port is the open one, it is closed before the event is posted,
                ' so the owner sees comEvRemoveClosed and a closed port.
                If PortOpen And CommPort = CShort(iPortNumber) Then
                    PortOpen = False
                    PostEvent(clsPostEvent.PostEventConstants.OnPortEvent, _
                        CommPortEventConstants.comEvRemoveClosed, Format(iPortNumber, "COM0"))
                Else
                    PostEvent(clsPostEvent.PostEventConstants.OnPortEvent, _
                        CommPortEventConstants.comEvRemove, Format(iPortNumber, "COM0"))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends one text command as STX, the command, an optional two-digit hex checksum and CR, all
    ''' ASCII, and waits for a reply line, using the same retry and timeout rules as Query. It
    ''' returns the reply text without STX and CR, and without the checksum digits when bRxChkSum is
    ''' set; it returns Nothing on failure. An empty reply line also comes back as Nothing, because
    ''' CopyTo leaves the string Nothing for an empty buffer.
    ''' </summary>
    Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bRxChkSum As Boolean = False, _
           Optional ByVal bTxChkSum As Boolean = False) As String
        Dim bCommand() As Byte
        Dim bChkSum As Byte
        Dim szResults As String = Nothing
        Dim iAttempt As Integer
        Dim bSend() As Byte
        Dim iCommMonitorType As CommMonitorTypeConstants
        Dim iLastTimeout As Integer
        Dim iCheckTimeout As Integer
        Dim iCount As Integer

        m_iBusy += 1
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK

        If m_oSerialPort.IsOpen Then
            m_bGNet_Cancel = False
            ' The GNet mode bit refuses a second SendGNetCMD while one is waiting, independently
            ' of Query's bit.
            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 Then
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet
                If bTxChkSum Then
                    ' The checksum covers only the command text, not STX. For 'AB' it is 131, and
                    ' Right(Hex(256 + 131), 2) = '83' is appended. Adding 256 keeps a leading
                    ' zero, so 5 gives '05'.
                    bCommand = m_oEncode.GetBytes(szCMD)
                    bChkSum = GNetChkSum(bCommand)
                    szCMD = Chr(GNet_STX) + szCMD + Strings.Right(Hex(256 + bChkSum), 2) + Chr(GNet_CR)
                Else
                    szCMD = Chr(GNet_STX) + szCMD + Chr(GNet_CR)
                End If
                bCommand = m_oEncode.GetBytes(szCMD)
                iCommMonitorType = m_iCommMonitorType
                For iAttempt = 1 To m_iGNetRetry
                    m_tGNet.bReceived = False
                    ' The parser reads this flag at the CR to decide whether the last two
                    ' characters are a checksum, then overwrites it with the verdict.
                    m_tGNet.bCheckSum = bRxChkSum
                    m_bReSyncGNetPackage = True
                    If m_oSerialPort.IsOpen = False Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                        Exit For
                    End If
                    Try
                        m_oSerialPort.Write(bCommand, 0, bCommand.Length)
                        If iCommMonitorType <> CommMonitorTypeConstants.comMonitorNone Then
                            ReDim bSend(0 To (bCommand.Length - 1))
                            If (iCommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                                Array.Copy(bCommand, bSend, bCommand.Length)
                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                                CommMonitorEventConstants.comEvOutput, bSend)
                            End If
                            If (iCommMonitorType And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
                                Array.Copy(bCommand, bSend, bCommand.Length)
                                RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNet, _
                                        CommMonitorEventConstants.comEvOutput, bSend)
                            End If
                            bSend = Nothing
                        End If
                    Catch ex As Exception
                        ' Unlike Query, a write failure records the error but the attempt still
                        ' waits, and the loop goes on to the next attempt.
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        m_oLastError = ex
                    End Try
                    iLastTimeout = Environment.TickCount
                    iCheckTimeout = GNetTimeout
                    iCount = m_iDataReceivedCount
                    While (Math.Abs(Environment.TickCount - iLastTimeout) <= iCheckTimeout) AndAlso m_bGNet_Cancel = False

                        Thread.Sleep(1)

                        Try
                            With m_oSerialPort
                                If .IsOpen Then
                                    If .BytesToRead > 0 Then
                                        OnDataReceive()
                                    End If
                                End If
                            End With
                        Catch ex As Exception
                            '//////////////////////////////////////////////////////////////////////////////////
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = ex
                        End Try

                        If iCount <> m_iDataReceivedCount Then
                            iLastTimeout = Environment.TickCount
                            iCount = m_iDataReceivedCount
                        Else
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        If m_tGNet.bReceived Then Exit For
                    End While

                    If m_bGNet_Cancel Then
                        Exit For
                    End If
                    If iAttempt < m_iGNetRetry Then
                        System.Threading.Thread.Sleep(50)
                    End If
                Next
                '//////////////////////////////////////////////////////////////////////////////////
                If m_bGNet_Cancel Then
                    szResults = Nothing
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf m_tGNet.bReceived Then
                    ' When a checksum was requested and did not match, the result stays Nothing
                    ' and GNETCHKERR is set; otherwise the stored line is returned.
                    If bRxChkSum Then
                        If m_tGNet.bCheckSum Then
                            m_tGNet.oPackage.CopyTo(szResults)
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                        End If
                    Else
                        '//Don't Cared Checksum.
                        m_tGNet.oPackage.CopyTo(szResults)
                    End If
                    If bRxChkSum And m_tGNet.bCheckSum = False Then
                    Else
                        m_tGNet.oPackage.CopyTo(szResults)
                    End If
                ElseIf m_oSerialPort.IsOpen Then
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                Else
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                End If
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask
            Else
                '/// GNET COMMAND是忙碌
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        End If
        m_iBusy -= 1
        Return szResults
    End Function

    ''' <summary>
    ''' Defers an event to the window's thread. The clsPostEvent object travels as a GCHandle in
    ''' LParam; m_oWinMsg_WindowProc turns it back into the object and frees the handle.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As clsPostEvent.PostEventConstants, ByVal iEventParam As Integer, _
            ByRef szEventParam As String)
        Dim oMsg As New Message

        With oMsg
            .HWnd = CType(m_oWinMsg.HWnd, System.IntPtr)
            .Msg = clsWinMsg.WM_GNET_POST_EVENT
            ' The handle keeps the clsPostEvent reachable while only its IntPtr sits in the queued
            ' call; m_oWinMsg_WindowProc frees it.
            .LParam = GCHandle.ToIntPtr(GCHandle.Alloc(New clsPostEvent(iEvent, _
                iEventParam, szEventParam)))
        End With
        m_oWinMsg.PostMessage(oMsg)
    End Sub

    Private Sub PostEvent(ByVal iEvent As clsPostEvent.PostEventConstants, _
            ByVal iEventParam As Integer)
        PostEvent(iEvent, iEventParam, CType(Nothing, String))
    End Sub

    ''' <summary>
    ''' The integer argument is -1 when only text is passed.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As clsPostEvent.PostEventConstants, _
            ByRef szEventParam As String)
        PostEvent(iEvent, -1, szEventParam)
    End Sub

    ''' <summary>
    ''' Parser states: between frames, inside a binary frame begun by SOH, and inside a text line
    ''' begun by STX.
    ''' </summary>
    Private Enum OnReceivedConstants
        OnReceived_None
        OnReceived_SOH
        OnReceived_STX
    End Enum

    ''' <summary>
    ''' Reads everything waiting at the port and feeds it byte by byte through the frame parser.
    ''' Completed binary frames go to m_tGNetPlus or, for event frames, are posted as OnGNetPlus;
    ''' completed text lines go to m_tGNet and, with no text command waiting, are posted as
    ''' OnGNetEvent. Remaining bytes are queued in m_oRxBuffer, and OnComm is posted while that
    ''' buffer is non-empty.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub OnDataReceive()
        ' A nested call returns at once, without reading the port or bumping the activity counter.
        If m_bIsOnDataReceived Then Exit Sub
        m_bIsOnDataReceived = True
        ' Finally clears both entry marks even when a handler (OnMonitor) throws; else no later
        ' data would be parsed.
        Try
        Dim iCacheSize As Integer
        Dim bIsRxOver As Boolean = False
        Const CONSTANT_MIN_SERIAL_IO_SIZE As Integer = 1024 * 4

        ' The Input buffer cap is InBufferSize, but never less than 4096 bytes.
        If m_iInBufferSize < CONSTANT_MIN_SERIAL_IO_SIZE Then
            iCacheSize = CONSTANT_MIN_SERIAL_IO_SIZE
        Else
            iCacheSize = m_iInBufferSize
        End If
        ' Wraps at 65536; the wait loops only test whether it changed.
        m_iDataReceivedCount = (m_iDataReceivedCount + 1) And &HFFFF
        m_oLastError = Nothing
        With m_oSerialPort
            Dim iSize As Integer
            Dim iPackSize As Integer
            Dim bCurrent() As Byte
            Dim bBuf() As Byte
            Dim iDataLen As Integer
            Dim bChkSum As Byte
            Dim i As Integer
            Dim bIsFull As Boolean
            Dim iCRC16 As Integer
            Dim bIsCRCOK As Boolean
            Dim iEventCode As Integer
            Dim szMsg As String = Nothing
            Dim szEvent As String
            Dim iCommMonitorType As CommMonitorTypeConstants
            Dim bIsGNetPlus As Boolean
            Dim bIsGNet As Boolean

            Try
                iSize = .BytesToRead
            Catch ex As Exception
                iSize = 0
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try

            If iSize > 0 And m_iEnterDataReceived = 0 Then
                m_iEnterDataReceived += 1
                ' The parser restarts when a command requested a resync, or when the gap since the
                ' last chunk reaches GNetTimeout: with the default 1000, a chunk arriving 1.2 s
                ' after the previous one abandons any partial frame. Timer is in seconds, hence
                ' the factor of 1000.
                If m_bReSyncGNetPackage OrElse _
                        Math.Abs(m_dblLastReceivedTime - Microsoft.VisualBasic.Timer) * 1000 >= GNetTimeout Then
                    m_bReSyncGNetPackage = False
                    m_iReceiveAction = OnReceivedConstants.OnReceived_None
                End If
                ReDim bCurrent(0 To (iSize - 1))
                Try
                    ' Reads, in one call, everything that was waiting when the count was taken.
                    .Read(bCurrent, 0, iSize)
                Catch ex As Exception
                    iSize = 0
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = ex
                End Try

                If iSize > 0 Then
                    '/////////////////////////////////////////////////////////////////////////////
                    iCommMonitorType = m_iCommMonitorType
                    If (iCommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
                        ReDim bBuf(0 To (iSize - 1))
                        Array.Copy(bCurrent, bBuf, iSize)
                        RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorRAW, _
                            CommMonitorEventConstants.comEvInput, bBuf)
                        bBuf = Nothing
                    End If
                    bIsGNetPlus = False
                    '/////////////////////////////////////////////////////////////////////////////
                    If (GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) <> 0 Then
                        bIsGNetPlus = True
                    ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) <> 0 Then
                        bIsGNetPlus = True
                    End If
                    '/////////////////////////////////////////////////////////////////////////////
                    bIsGNet = False
                    If (GNetEvent And GNetEventConstants.GNetEvent_GNet) <> 0 Then
                        bIsGNet = True
                    ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) <> 0 Then
                        bIsGNet = True
                    End If

                    For i = 0 To bCurrent.Length - 1
                        ' The cap is checked before every byte. Once it is reached, further bytes
                        ' outside frames are dropped, and one comEventRxOver is posted after the
                        ' chunk.
                        If m_oRxBuffer.GetSize < iCacheSize Then
                            bIsFull = False
                        Else
                            bIsRxOver = True
                            bIsFull = True
                        End If
                        ' With GNetEvent None every byte is queued first, and bIsFull is then
                        ' forced on so that the appends below cannot queue it a second time.
                        If GNetEvent = GNetEventConstants.GNetEvent_None Then
                            If bIsFull = False Then
                                m_oRxBuffer.Append(bCurrent(i))
                                bIsFull = True
                            End If
                        End If
                        Select Case m_iReceiveAction
                            Case OnReceivedConstants.OnReceived_None
                                ' Start bytes are not kept in the frame buffer; SOH or STX without
                                ' its protocol enabled is just data.
                                Select Case bCurrent(i)
                                    Case GNet_SOH
                                        If bIsGNetPlus Then
                                            m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                            m_oGNetBuffer.Clear()
                                        Else
                                            If bIsFull = False Then
                                                m_oRxBuffer.Append(bCurrent(i))
                                            End If
                                        End If
                                    Case GNet_STX
                                        If bIsGNet Then
                                            m_iReceiveAction = OnReceivedConstants.OnReceived_STX
                                            m_oGNetBuffer.Clear()
                                        Else
                                            If bIsFull = False Then
                                                m_oRxBuffer.Append(bCurrent(i))
                                            End If
                                        End If
                                    Case Else
                                        If bIsFull = False Then
                                            m_oRxBuffer.Append(bCurrent(i))
                                        End If
                                End Select
                            Case OnReceivedConstants.OnReceived_SOH
                                '------------------------------------------------------------------------
                                '  bCurrent[0] = SOH
                                '  bCurrent[1] = ADDR
                                '  bCurrent[2] = iFunction
                                '  bCurrent[3] = Length(if iFunction = 18, then Event code)
                                '  bCurrent[4] ..., Data
                                '
                                '   CRCL
                                '   CRCH
                                '------------------------------------------------------------------------
                                m_oGNetBuffer.Append(bCurrent(i))
                                iPackSize = m_oGNetBuffer.GetSize
                                ' The length byte has arrived. The frame is complete at length + 5
                                ' bytes: with length 2, at the seventh byte.
                                If iPackSize > GNETPACKAGE_LENGTH Then
                                    '// 符合最低要求
                                    iDataLen = m_oGNetBuffer.Buffer(GNETPACKAGE_LENGTH)

                                    If iPackSize >= (iDataLen + GNETPACKAGE_NODATASIZE) Then
                                        ' The CRC is read high byte first from just after the data
                                        ' and compared with the CRC of everything before it.
                                        iCRC16 = (((CInt(m_oGNetBuffer.Buffer(GNETPACKAGE_DATA + iDataLen))) << 8) + _
                                        m_oGNetBuffer.Buffer(iDataLen + GNETPACKAGE_DATA + 1))
                                        bIsCRCOK = False
                                        If GNetCRC16(m_oGNetBuffer.Buffer, iPackSize - 2) = iCRC16 Then
                                            bIsCRCOK = True
                                        End If
                                        ' Function 18 frames are unsolicited events. With a good
                                        ' CRC, the first up to four data bytes, low byte first,
                                        ' are posted as OnGNetPlus. They are never stored as a
                                        ' reply, so a waiting Query keeps waiting.
                                        If (m_oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION) = GNet_EVN) Then
                                            '// Event
                                            If bIsCRCOK Then
                                                m_oGNetBuffer.GNetCopyTo(iEventCode)
                                                PostEvent(clsPostEvent.PostEventConstants.OnGNetPlusEvent, iEventCode)
                                            End If
                                        Else
                                            '// Normal Package
                                            m_tGNetPlus.oPackage.Clear()
                                            m_tGNetPlus.oPackage.Append(m_oGNetBuffer.Buffer, 0, iPackSize)
                                            m_tGNetPlus.bCheckSum = bIsCRCOK
                                            m_tGNetPlus.bReceived = True
                                        End If
                                        If (iCommMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
                                            ' The monitor copy is the frame with SOH put back at
                                            ' index 0, so iPackSize + 1 bytes.
                                            ReDim bBuf(0 To iPackSize)
                                            m_oGNetBuffer.CopyTo(bBuf, 1)
                                            bBuf(0) = GNet_SOH
                                            RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNetPlus, _
                                                CommMonitorEventConstants.comEvInput, bBuf)
                                            bBuf = Nothing
                                        End If
                                        m_oGNetBuffer.Clear()
                                        m_iReceiveAction = OnReceivedConstants.OnReceived_None
                                    End If
                                End If
                            Case OnReceivedConstants.OnReceived_STX
                                '------------------------------------------------------------------------
                                'PACKAGE:    CR.
                                '  bCurrent(0)     = STX
                                '  bCurrent(...)   = PACKAGE
                                '  {PACKAGE_CHK[0]}(Optional)
                                '  {PACKAGE_CHK[1]}(Optional)
                                '  bCurrent(n - 1) = CR
                                iPackSize = m_oGNetBuffer.GetSize
                                ' An SOH inside a text line abandons the line and starts a binary
                                ' frame, whether or not binary framing is enabled.
                                Select Case bCurrent(i)
                                    Case GNet_SOH
                                        m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                        m_oGNetBuffer.Clear()
                                    Case GNet_CR
                                        m_tGNet.oPackage.Clear()
                                        ' Example: the line 'AB83' gives '&H83' = 131, which
                                        ' equals the sum of 'A' and 'B', so the checksum passes,
                                        ' and the stored package is 'AB'. A line of two characters
                                        ' or fewer leaves the package empty and fails.
                                        If m_tGNet.bCheckSum Then
                                            m_tGNet.bCheckSum = False
                                            If iPackSize > 2 Then
                                                szMsg = "&H" + Chr((m_oGNetBuffer.Buffer(iPackSize - 2))) + _
                                                    Chr(m_oGNetBuffer.Buffer(iPackSize - 1))
                                                If Versioned.IsNumeric(szMsg) Then
                                                    bChkSum = CType(szMsg, Byte)
                                                    '// bChkSum CONTAINED CHECKSUM.
                                                    If bChkSum = GNetChkSum(m_oGNetBuffer.Buffer, iPackSize - 2) Then
                                                        m_tGNet.bCheckSum = True
                                                    End If
                                                End If
                                                m_tGNet.oPackage.Append(m_oGNetBuffer.Buffer, 0, iPackSize - 2)
                                            End If
                                        Else
                                            '// Don't Cared Checksum.
                                            m_tGNet.oPackage.Append(m_oGNetBuffer.Buffer, 0, iPackSize)
                                        End If
                                        ' With no text command waiting, the line is posted as
                                        ' OnGNetEvent. The posted text is the whole line, checksum
                                        ' digits included, and an empty line posts nothing.
                                        If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 Then
                                            '------------------------------------------------------------------------------------------
                                            '                      PostEvent
                                            '------------------------------------------------------------------------------------------
                                            szEvent = Nothing
                                            If m_oGNetBuffer.CopyTo(szEvent) Then
                                                PostEvent(clsPostEvent.PostEventConstants.OnGNetEvent, szEvent)
                                            End If
                                            '------------------------------------------------------------------------------------------
                                        End If
                                        If (iCommMonitorType And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
                                            ' The monitor copy is the line wrapped in STX and CR,
                                            ' so it is two bytes longer than the line.
                                            ReDim bBuf(0 To (iPackSize + 2 - 1))
                                            m_oGNetBuffer.CopyTo(bBuf, 1)
                                            bBuf(0) = GNet_STX
                                            bBuf(UBound(bBuf)) = GNet_CR

                                            RaiseEvent OnMonitor(CommMonitorTypeConstants.comMonitorGNet, _
                                                CommMonitorEventConstants.comEvInput, bBuf)
                                            bBuf = Nothing
                                        End If
                                        m_oGNetBuffer.Clear()
                                        ' Set for every completed line, even an unsolicited one;
                                        ' SendGNetCMD clears it before each write.
                                        m_tGNet.bReceived = True
                                        m_iReceiveAction = OnReceivedConstants.OnReceived_None
                                    Case Else
                                        m_oGNetBuffer.Append(bCurrent(i))
                                End Select
                        End Select
                    Next
                    '/////////////////////////////////////////////////////////////////////////////
                    If bIsRxOver Then
                        PostEvent(clsPostEvent.PostEventConstants.OnCommEvent, _
                            CommEventConstants.comEventRxOver)
                    End If
                    ' Posted after every chunk while the Input buffer is non-empty, so OnComm with
                    ' comEvReceive repeats until the owner reads the data.
                    If m_oRxBuffer.GetSize > 0 Then
                        PostEvent(clsPostEvent.PostEventConstants.OnCommEvent, _
                                CommEventConstants.comEvReceive)
                    End If
                End If
                ' Updated only when data was read, so the resync gap is measured between chunks
                ' that actually carried bytes.
                m_dblLastReceivedTime = Microsoft.VisualBasic.Timer
                m_iEnterDataReceived -= 1
            End If
        End With
        Finally
            m_iEnterDataReceived = 0
            m_bIsOnDataReceived = False
        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As Message) Handles m_oWinMsg.WindowProc
        ' Runs on the window's thread for every message the hidden form handles. WM_GNET_EVENT
        ' with comEvReceive parses pending data now; any other code is stored in CommEvent and
        ' raised as OnComm. WM_GNET_POST_EVENT unpacks a clsPostEvent and raises the event it
        ' names.
        If oMsg.Msg = clsWinMsg.WM_GNET_EVENT Then
            Dim iCommEvent As Integer

            iCommEvent = oMsg.WParam.ToInt32
            Select Case iCommEvent
                Case CommEventConstants.comEvReceive
                    OnDataReceive()
                Case Else
                    m_iCommEvent = CType(iCommEvent, CommEventConstants)
                    RaiseEvent OnComm()
            End Select
        ElseIf oMsg.Msg = clsWinMsg.WM_GNET_POST_EVENT Then
            Dim oPostEvent As clsPostEvent
            ' LParam holds the handle made by PostEvent. The object is recovered by its type.
            Dim oHandle As GCHandle = GCHandle.FromIntPtr(oMsg.LParam)
            oPostEvent = CType(oHandle.Target, clsPostEvent)
            ' Each posted handle is freed exactly once here, right after the object is recovered.
            oHandle.Free()
            With oPostEvent
                Select Case .PostEvent
                    Case clsPostEvent.PostEventConstants.OnPortEvent
                        RaiseEvent OnPort(CType(.EventParam, CommPortEventConstants), .EventParamEx)
                    Case clsPostEvent.PostEventConstants.OnGNetEvent
                        RaiseEvent OnGNetEvent(.EventParamEx)
                    Case clsPostEvent.PostEventConstants.OnGNetPlusEvent
                        RaiseEvent OnGNetPlus(.EventParam)
                    Case clsPostEvent.PostEventConstants.OnCommEvent
                        m_iCommEvent = CType(.EventParam, CommEventConstants)
                        RaiseEvent OnComm()
                End Select
            End With
            oPostEvent = Nothing
        End If
    End Sub
#End Region

End Class
