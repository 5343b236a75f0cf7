' Wraps a serial port opened through native comm calls imported from coredll.dll, and exposes its
' line settings as properties that reach the port's DCB only when Open runs. Open builds the port
' name, opens the port for exclusive read/write, applies baud, framing and the handshake flags
' assembled by BuildDCBFlags and SetBits, sizes the queues and installs fixed timeouts through
' pSetTimeout. ReadCommBlock and WriteCommBlock then make blocking transfers on that handle.
' WriteCommBlock can also drive RTS around a transfer and wait for CTS, timing both with
' SerialMsecTimer. The handle field mhRS is the shared state: each read, write and line operation
' checks it against INVALID_HANDLE_VALUE, and Close resets it to that value.
Option Explicit On

Imports System
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices

Friend Class ParSerial

#Region "Comm Framework Constructs"

#Region "Serial Port Handling (SET/GET)"

    ''' <summary>
    ''' pSetTimeout fills all five fields, in milliseconds, so none of them keeps a value from the
    ''' port's previous timeouts.
    ''' </summary>
    Private Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As Integer
        Public ReadTotalTimeoutMultiplier As Integer
        Public ReadTotalTimeoutConstant As Integer
        Public WriteTotalTimeoutMultiplier As Integer
        Public WriteTotalTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' Bits1 holds the packed flag bits of the native device control block. Open takes the current
    ''' block from GetCommState and overwrites only BaudRate, Bits1, ByteSize, Parity and StopBits,
    ''' leaving the other fields as the driver reported them.
    ''' </summary>
    Private Structure DCB
        Public DCBlength As Integer
        Public BaudRate As Integer
        Public Bits1 As Integer
        Public wReserved As Short
        Public XonLim As Short
        Public XoffLim As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Byte
        Public XoffChar As Byte
        Public ErrorChar As Byte
        Public EofChar As Byte
        Public EvtChar As Byte
        Public wReserved2 As Short
    End Structure

    Private Structure COMMCONFIG
        Public dwSize As Integer
        Public wVersion As Short
        Public wReserved As Short
        Public dcbx As DCB
        Public dwProviderSubType As Integer
        Public dwProviderOffset As Integer
        Public dwProviderSize As Integer
        Public wcProviderData As Byte
    End Structure
#End Region

#Region "Error Handling, Overlapped IO, & Status"
    ''' <summary>
    ''' ClearCommError fills this; WriteCommBlock reads cbOutQue to tell when every written byte has
    ''' left the transmit queue.
    ''' </summary>
    Public Structure COMSTAT
        Public Bits1 As Integer
        Public cbInQue As Integer
        Public cbOutQue As Integer
    End Structure

    ''' <summary>
    ''' ReadFile and WriteFile each receive a freshly created instance. Open creates the handle
    ''' without FILE_FLAG_OVERLAPPED, so those calls still complete synchronously.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure OVERLAPPED
        Public Internal As Integer
        Public InternalHigh As Integer
        Public Offset As Integer
        Public OffsetHigh As Integer
        Public hEvent As Integer
    End Structure

#End Region

#Region "Enumerations"



    Public Enum Mode
        NonOverlapped
        Overlapped
    End Enum

#End Region

    ' Constants for the PurgeComm() Win32 API procedure
    Private Const PURGE_RXABORT As Integer = &H2
    Private Const PURGE_RXCLEAR As Integer = &H8
    Private Const PURGE_TXABORT As Integer = &H1
    Private Const PURGE_TXCLEAR As Integer = &H4

    ''' <summary>
    ''' Uses the same values as the PURGE_ constants and can be combined with Or, as Open and
    ''' WriteCommBlock do to clear both queues in one call.
    ''' </summary>
    Private Enum PurgeBuffers
        RXAbort = &H2
        RXClear = &H8
        TxAbort = &H1
        TxClear = &H4
    End Enum

    ' Constants for the CreateFile() Win32 API procedure
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const INVALID_HANDLE_VALUE As Integer = -1

    Private Const IO_BUFFER_SIZE As Integer = 1024
    ' This controls the size of the overlapped read()
    Private Const ERROR_IO_PENDING As Integer = 997
    Private Const WAIT_OBJECT_0 As Integer = 0
    Private Const ERROR_IO_INCOMPLETE As Integer = 996
    Private Const WAIT_TIMEOUT As Integer = &H102S

    ' Constant for overlapped WaitForSingleObject()
    Private Const INFINITE As Integer = &HFFFFS
    ' This is passed to WFSO for overlapped IO()
    Private Sub SetBits(ByRef nFlags As Integer, ByVal nBit As Integer, _
                        ByVal nLen As Integer, ByVal nVal As Integer)
        Try
            Dim i As Integer
            ' Copies the low nLen bits of nVal into nFlags starting at bit nBit, by adding
            ' 2^(i+nBit) for each set bit i; higher bits of nVal are ignored. For example,
            ' nBit=12, nLen=2, nVal=1 adds only 4096. Adding gives the same result as Or only
            ' while the target bits are still clear, so each position may be written once per
            ' nFlags.
            For i = 0 To nLen - 1
                ' The And result converts to Boolean, so any non-zero masked value counts as a set
                ' bit.
                If (nVal And CInt(Math.Pow(2, i))) Then nFlags = nFlags + CInt(Math.Pow(2, i + nBit))
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Values for the two-bit RTS and DTR fields that BuildDCBFlags places at bits 12-13 and 4-5 of
    ''' the DCB flags; RTSMode and DTRMode default to the ENABLE value.
    ''' </summary>
    Private Const RTS_CONTROL_DISABLE As Integer = 0
    Private Const RTS_CONTROL_ENABLE As Integer = 1
    Private Const RTS_CONTROL_HANDSHAKE As Integer = 2
    Private Const RTS_CONTROL_TOGGLE As Integer = 3
    Private Const DTR_CONTROL_DISABLE As Integer = 0
    Private Const DTR_CONTROL_ENABLE As Integer = 1
    Private Const DTR_CONTROL_HANDSHAKE As Integer = 2

    ' Win32 API definitions
    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function BuildCommDCB(ByVal lpDef As String, ByRef lpDCB As DCB) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function ClearCommError(ByVal hFile As Integer, _
                        ByRef lpErrors As Integer, ByRef l As COMSTAT) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function CreateFile(ByVal lpFileName As String, _
                        ByVal dwDesiredAccess As Integer, _
                        ByVal dwShareMode As Integer, _
                        ByVal lpSecurityAttributes As Integer, _
                        ByVal dwCreationDisposition As Integer, _
                        ByVal dwFlagsAndAttributes As Integer, _
                        ByVal hTemplateFile As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal ifunc As Integer) As Boolean

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Public Shared Function GetCommModemStatus(ByVal hFile As Integer, ByRef lpModemStatus As Integer) As Boolean

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetLastError() As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetOverlappedResult(ByVal hFile As Integer, _
                        ByRef lpOverlapped As OVERLAPPED, _
                        ByRef lpNumberOfBytesTransferred As Integer, _
                        ByVal bWait As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function PurgeComm(ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function ReadFile(ByVal hFile As Integer, ByVal Buffer As Byte(), _
                        ByVal nNumberOfBytesToRead As Integer, _
                        ByRef lpNumberOfBytesRead As Integer, _
                        ByRef lpOverlapped As OVERLAPPED) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function SetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function SetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function SetupComm(ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
        Private Shared Function SetCommMask(ByVal hFile As Integer, ByVal lpEvtMask As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function WaitCommEvent(ByVal hFile As Integer, ByRef Mask As EventMasks, ByRef lpOverlap As OVERLAPPED) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    End Function

    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function WriteFile(ByVal hFile As Integer, ByVal Buffer As Byte(), _
                        ByVal nNumberOfBytesToWrite As Integer, _
                        ByRef lpNumberOfBytesWritten As Integer, _
                        ByRef lpOverlapped As OVERLAPPED) As Integer

    End Function


    Public Event TxCompleted()
    Public Event CommEvent(ByVal Mask As EventMasks)
    ''' <summary>
    ''' This is the native port handle; INVALID_HANDLE_VALUE (-1) marks the closed state, tested by
    ''' IsOpen and by each operation before it touches the port.
    ''' </summary>
    Private mhRS As Integer = INVALID_HANDLE_VALUE
    Private miPort As Integer = 1 ' Port number (1 = COM1, etc.)
    ''' <summary>
    ''' The properties only store these line settings. They take effect at the next Open, which
    ''' copies them into the DCB, so changing them while the port is open does not reconfigure it.
    ''' </summary>
    Private miBaudRate As Integer = 9600
    Private meParity As Integer = 0
    Private meStopBit As Integer = 0
    Private miDataBit As Integer = 8
    ''' <summary>
    ''' Serves as the queue size passed to SetupComm and as the read length when ReadCommBlock gets
    ''' nLength 0.
    ''' </summary>
    Private miBufferSize As Integer = 512
    Private meMode As Mode
    Private mbWriteErr As Boolean

#End Region

    Private meMask As EventMasks 'Local variable(s) to hold property value(s)

    ''' <summary>
    ''' BuildDCBFlags or WriteCommBlock read these handshake settings; m_XonXoff has no property, so
    ''' the software flow-control bits stay as initialised.
    ''' </summary>
    Private m_RTSMode As Integer = RTS_CONTROL_ENABLE
    Private m_DTRMode As Integer = DTR_CONTROL_ENABLE
    Private m_CTSOutFlow As Integer = 0
    Private m_DSROutFlow As Integer = 0
    Private m_XonXoff As Integer = 0
    Private m_LineControl As Boolean = False
    Private m_CTSEnable As Boolean = False
    ''' <summary>
    ''' Milliseconds that WriteCommBlock waited for CTS on its last line-controlled write, exposed
    ''' read-only through CTSDelay.
    ''' </summary>
    Private m_CTSDelay As Integer = 0
    ''' <summary>
    ''' The RTS off and on delays are milliseconds passed to Thread.Sleep around a line-controlled
    ''' write.
    ''' </summary>
    Private m_RTSOffDelay As Integer = 0
    Private m_RTSOnDelay As Integer = 0

    Public Event DataReceived(ByVal DataBuffer As Byte())

#Region " Delegates "
#Region " Serial Port Event Delegates "
#End Region
#End Region

#Region "Serial Port Access Methods"

    ''' <summary>
    ''' Result codes of WriteCommBlock and Write. WRITE_ERR_TIMEOUT also covers a failed WriteFile
    ''' and any exception, not only an elapsed timeout.
    ''' </summary>
    Public Const WRITE_ERR_SUCCESS As Integer = 0
    Public Const WRITE_ERR_TIMEOUT As Integer = 1
    Public Const WRITE_ERR_CTSTIMEOUT As Integer = 2
    Public Const WRITE_ERR_PORTCLOSED As Integer = 3


    Public Property BaudRate() As Integer
        Get
            Return miBaudRate
        End Get
        Set(ByVal Value As Integer)
            miBaudRate = Value
        End Set
    End Property

    Public Property RTSMode() As Integer
        Get
            Return m_RTSMode
        End Get
        Set(ByVal Value As Integer)
            m_RTSMode = Value
        End Set
    End Property

    Public Property DTRMode() As Integer
        Get
            Return m_DTRMode
        End Get
        Set(ByVal Value As Integer)
            m_DTRMode = Value
        End Set
    End Property

    Public Property CTSOutFlow() As Integer
        Get
            Return m_CTSOutFlow
        End Get
        Set(ByVal Value As Integer)
            m_CTSOutFlow = Value
        End Set
    End Property

    Public Property DSROutFlow() As Integer
        Get
            Return m_DSROutFlow
        End Get
        Set(ByVal Value As Integer)
            m_DSROutFlow = Value
        End Set
    End Property

    Public Property CTSEnable() As Boolean
        Get
            Return m_CTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_CTSEnable = Value
        End Set
    End Property

    Public ReadOnly Property CTSDelay() As Integer
        Get
            Return m_CTSDelay
        End Get
    End Property

    Public Property RTSOffDelay() As Integer
        Get
            Return m_RTSOffDelay
        End Get
        Set(ByVal Value As Integer)
            m_RTSOffDelay = Value
        End Set
    End Property

    Public Property RTSOnDelay() As Integer
        Get
            Return m_RTSOnDelay
        End Get
        Set(ByVal Value As Integer)
            m_RTSOnDelay = Value
        End Set
    End Property

    Public Property LineControl() As Boolean
        Get
            Return m_LineControl
        End Get
        Set(ByVal Value As Boolean)
            m_LineControl = Value
        End Set
    End Property

    Public Property BufferSize() As Integer
        Get
            Return miBufferSize
        End Get
        Set(ByVal Value As Integer)
            miBufferSize = Value
        End Set
    End Property

    Public Property DataBit() As Integer
        Get
            Return miDataBit
        End Get
        Set(ByVal Value As Integer)
            miDataBit = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the stored settings, Dtr and Rts act on the open port at once through
    ''' EscapeCommFunction. With no open port the value is dropped, and the result of the call is
    ''' not examined.
    ''' </summary>
    Public WriteOnly Property Dtr() As Boolean
        Set(ByVal Value As Boolean)
            If mhRS = INVALID_HANDLE_VALUE Then
                ' Do nothing
            ElseIf Value = True Then
                EscapeCommFunction(mhRS, Lines.SetDtr)
            Else
                EscapeCommFunction(mhRS, Lines.ClearDtr)
            End If
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return (Not (mhRS = INVALID_HANDLE_VALUE))
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 both when the port is closed and when GetCommModemStatus fails, so a 0 cannot be
    ''' told apart from all four lines being off.
    ''' </summary>
    Public ReadOnly Property ModemStatus() As ModemStatusBits
        Get
            Dim nStatus As Integer
            If mhRS = INVALID_HANDLE_VALUE Then Return 0
            If GetCommModemStatus(mhRS, nStatus) = False Then Return 0
            Return CType(nStatus, ModemStatusBits)
        End Get
    End Property

    ''' <summary>
    ''' Written unchanged into DCB.Parity, so it takes the native codes (0 none, 1 odd, 2 even, 3
    ''' mark, 4 space). StopBit likewise takes 0 for one, 1 for one and a half, and 2 for two stop
    ''' bits.
    ''' </summary>
    Public Property Parity() As Integer
        Get
            Return meParity
        End Get
        Set(ByVal Value As Integer)
            meParity = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return miPort
        End Get
        Set(ByVal Value As Integer)
            miPort = Value
        End Set
    End Property

    Public WriteOnly Property Rts() As Boolean
        Set(ByVal Value As Boolean)
            If mhRS = INVALID_HANDLE_VALUE Then
                ' Do nothing
            ElseIf Value = True Then
                EscapeCommFunction(mhRS, Lines.SetRts)
            Else
                EscapeCommFunction(mhRS, Lines.ClearRts)
            End If
        End Set
    End Property

    Public Property StopBit() As Integer
        Get
            Return meStopBit
        End Get
        Set(ByVal Value As Integer)
            meStopBit = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Flag values of the native comm event mask; the WaitCommEvent declaration and the CommEvent
    ''' event use this type.
    ''' </summary>
    <System.FlagsAttribute()> _
    Public Enum EventMasks
        RxChar = &H1
        RXFlag = &H2
        TxBufferEmpty = &H4
        ClearToSend = &H8
        DataSetReady = &H10
        ReceiveLine = &H20
        [Break] = &H40
        StatusError = &H80
        Ring = &H100
    End Enum


    ''' <summary>
    ''' Function codes that the Dtr and Rts setters pass to EscapeCommFunction.
    ''' </summary>
    Private Enum Lines
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum


    ''' <summary>
    ''' Returns the ModemStatusBits as a plain Integer; with CTS and DSR both on it yields &amp;H10
    ''' Or &amp;H20 = 48.
    ''' </summary>
    Public Function CheckLineStatus() As Integer
        Return Convert.ToInt32(ModemStatus)
    End Function

    ''' <summary>
    ''' Discards only unread received bytes; the transmit queue is left alone.
    ''' </summary>
    Public Sub ClearInputBuffer()
        If Not (mhRS = INVALID_HANDLE_VALUE) Then
            PurgeComm(mhRS, PurgeBuffers.RXClear)
        End If
    End Sub

    ''' <summary>
    ''' Calls after the first do nothing, since the handle is reset to the closed sentinel.
    ''' </summary>
    Public Sub Close()
        If Not (mhRS = INVALID_HANDLE_VALUE) Then
            CloseHandle(mhRS)
            mhRS = INVALID_HANDLE_VALUE
        End If
    End Sub

    Public Function Open() As Boolean
        Dim sPort As String
        Dim CS As COMSTAT
        Dim nDummy As Integer
        Dim nErr As Integer
        Dim DCB As DCB
        Dim nAccess As Integer = GENERIC_READ Or GENERIC_WRITE
        Dim nAttrib As Integer = 0


        ' A port number of zero or less is rejected before any native call.
        If miPort <= 0 Then Return False
        Try
            ' Create file handle to serial port (COM1, etc.)
            If miPort > 9 Then
                sPort = "\\.\COM" & CStr(miPort)
            Else
                sPort = "COM" & CStr(miPort)
            End If

            sPort = sPort & ":"

            ' Share mode 0 opens the port exclusively, and nAttrib 0 means no
            ' FILE_FLAG_OVERLAPPED, so all later reads and writes block.
            mhRS = CreateFile(sPort, nAccess, 0, 0, OPEN_EXISTING, nAttrib, 0)
            If mhRS = INVALID_HANDLE_VALUE Then Return False

            ' Clears pending error state and empties both queues before reconfiguring. The results
            ' are assigned but not tested, so only a SetCommState failure ends the open.
            nErr = ClearCommError(mhRS, nDummy, CS)
            nErr = PurgeComm(mhRS, (PurgeBuffers.RXClear Or PurgeBuffers.TxClear))

            ' Reading the current state first keeps driver values for fields this class does not
            ' set, such as the Xon/Xoff characters and limits.
            nErr = GetCommState(mhRS, DCB)

            DCB.BaudRate = miBaudRate
            DCB.Bits1 = BuildDCBFlags()
            DCB.ByteSize = CType(miDataBit, Byte)
            DCB.Parity = CType(meParity, Byte)
            DCB.StopBits = CType(meStopBit, Byte)

            nErr = SetCommState(mhRS, DCB)
            ' On failure the handle is closed again so IsOpen stays false; the caller gets only
            ' False, with no error code.
            If nErr = 0 Then
                Close()
                Return False
            End If
            ' The input and output queues both get miBufferSize bytes, 512 unless BufferSize was
            ' changed; timeouts are applied last, after the state has been accepted.
            nErr = SetupComm(mhRS, miBufferSize, miBufferSize)

            pSetTimeout()
        Catch ex As Exception
            Close()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stores every argument through its property, forces BufferSize back to 512 and then runs the
    ''' parameterless Open; the settings stay on the object even if opening fails.
    ''' </summary>
    Public Function Open(ByVal nPort As Integer, ByVal nBaudRate As Integer, ByVal nDataBit As Integer, ByVal nParity As Integer, ByVal nStopBit As Integer, ByVal bLineControl As Boolean, ByVal bCTSEnable As Boolean, ByVal nCTSOutFlow As Integer, ByVal nDSROutFlow As Integer, ByVal nRTSOnDelay As Integer, ByVal nRTSOffDelay As Integer, ByVal nRTSMode As Integer, ByVal nDTRMode As Integer) As Boolean

        Port = nPort
        BaudRate = nBaudRate
        DataBit = nDataBit
        Parity = nParity
        StopBit = nStopBit
        LineControl = bLineControl
        CTSEnable = bCTSEnable
        CTSOutFlow = nCTSOutFlow
        DSROutFlow = nDSROutFlow
        RTSOnDelay = nRTSOnDelay
        RTSOffDelay = nRTSOffDelay
        RTSMode = nRTSMode
        DTRMode = nDTRMode
        BufferSize = 512

        Return Open()
    End Function

    ''' <summary>
    ''' With default settings (no CTS or DSR flow, DTR and RTS modes 1, no Xon/Xoff) the result is
    ''' 1+2+16+4096 = 4115 (&amp;H1013). That is the binary and parity-check bits, DTR field value 1
    ''' at bit 4 and RTS field value 1 at bit 12.
    ''' </summary>
    Private Function BuildDCBFlags() As Integer
        Dim nFlags As Integer = 0


        SetBits(nFlags, 0, 1, 1)            '' fBinary is always TRUE:
        SetBits(nFlags, 1, 1, 1)            '' fParity on so we can detect parity errors:
        SetBits(nFlags, 2, 1, m_CTSOutFlow)
        SetBits(nFlags, 3, 1, m_DSROutFlow)
        SetBits(nFlags, 4, 2, m_DTRMode)
        SetBits(nFlags, 8, 1, m_XonXoff)    '' fOutX -- pass Ctrl-S & Ctrl-Q
        SetBits(nFlags, 9, 1, m_XonXoff)    '' fInX -- set with fOutX.  All we want is Ctrl-S/Ctrl-Q: 
        SetBits(nFlags, 12, 2, m_RTSMode)   '' fRtsControl

        BuildDCBFlags = nFlags

    End Function

    ''' <summary>
    ''' Interval and multiplier are 0, so a read returns after 70 ms with whatever has arrived. A
    ''' write may take 10 ms per byte plus 100 ms, so a 20-byte write times out after 10*20+100 =
    ''' 300 ms. The SetCommTimeouts result is not examined.
    ''' </summary>
    Private Sub pSetTimeout()
        Dim CT As COMMTIMEOUTS

        If mhRS = INVALID_HANDLE_VALUE Then Return

        CT.ReadIntervalTimeout = 0  ' // no interval timeout
        CT.ReadTotalTimeoutMultiplier = 0     ' // no read multiplier
        CT.ReadTotalTimeoutConstant = 70   ' // .07sec read timeout (70/1000)
        CT.WriteTotalTimeoutMultiplier = 10
        CT.WriteTotalTimeoutConstant = 100
        SetCommTimeouts(mhRS, CT)

    End Sub

    ''' <summary>
    ''' Reads up to nLength bytes (miBufferSize when nLength is 0) into a temporary buffer, then
    ''' copies the bytes read to the front of bufRead, which the caller must size for at least that
    ''' many. A return of 0 can mean no data within the 70 ms timeout, a closed port, a failed
    ''' ReadFile or an exception such as bufRead being too small; in that last case part of bufRead
    ''' may already be overwritten.
    ''' </summary>
    Public Function ReadCommBlock(ByRef bufRead As Byte(), ByVal nLength As Integer) As Integer
        Dim n As Integer
        Dim j As Integer
        Dim NewBytes As Integer   'Number of bytes actually read

        Dim nLen As Integer = nLength
        If nLen = 0 Then nLen = miBufferSize

        If mhRS = INVALID_HANDLE_VALUE Then
            Return 0
        End If

        Try
            Dim bufTemp(nLen - 1) As Byte
            Dim OS As New OVERLAPPED
            Dim bResult As Integer

            bResult = ReadFile(mhRS, bufTemp, nLen, NewBytes, OS)

            If bResult = 0 Then Return 0

            If NewBytes > 0 Then
                For j = 0 To NewBytes - 1
                    bufRead(j) = bufTemp(j)
                Next j
            End If

            Return NewBytes
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sends byteArrWrite. When LineControl is on, it frames the data with RTS: raise RTS, wait for
    ''' CTS or sleep RTSOnDelay, write, wait for the transmit queue to drain, sleep RTSOffDelay,
    ''' then drop RTS. nTimeout is in milliseconds and bounds the CTS wait and the drain wait
    ''' together, because the timer starts once before both.
    ''' </summary>
    Public Function WriteCommBlock(ByVal byteArrWrite As Byte(), ByVal nTimeout As Integer) As Integer
        Dim nDummy As Integer
        Dim nBytesWritten As Integer   'Number of bytes actually written
        Dim nResult As Integer      'write() function retutn result
        Dim sw As New SerialMsecTimer()

        Dim Com_Stat As COMSTAT

        If mhRS = INVALID_HANDLE_VALUE Then Return WRITE_ERR_PORTCLOSED

        Try
            ' Purging before every write also discards input not yet read, so any reply still in
            ' the receive queue is lost.
            PurgeComm(mhRS, PurgeBuffers.RXClear Or PurgeBuffers.TxClear)

            If (m_LineControl = True) Then
                Rts = True

                sw.StartElapsed()
                If (m_CTSEnable = True) Then
                    ' Polls modem status without sleeping until CTS is on, recording the wait in
                    ' m_CTSDelay. If CTS stays off past nTimeout, RTS is dropped and
                    ' WRITE_ERR_CTSTIMEOUT is returned without sending anything.
                    Do

                        If (ModemStatus And ModemStatusBits.ClearToSendOn) Then
                            m_CTSDelay = sw.GetElapsed()
                            Exit Do
                        End If

                        If sw.GetElapsed > nTimeout Then
                            Rts = False
                            Return WRITE_ERR_CTSTIMEOUT
                        End If
                    Loop
                Else
                    Thread.Sleep(m_RTSOnDelay)
                End If


                Dim OS As New OVERLAPPED
                ' Blocks until the driver accepts the bytes or the write timeout from pSetTimeout
                ' expires; a zero result drops RTS and reports WRITE_ERR_TIMEOUT.
                nResult = WriteFile(mhRS, byteArrWrite, byteArrWrite.Length, nBytesWritten, OS)

                If nResult = 0 Then
                    Rts = False
                    Return WRITE_ERR_TIMEOUT
                End If

                ' A returned WriteFile does not mean the bytes have left the port, so this polls
                ' cbOutQue every millisecond until it reaches 0. If ClearCommError itself returns
                ' 0 the loop ends and the write continues as if drained.
                While ClearCommError(mhRS, nDummy, Com_Stat)
                    If Com_Stat.cbOutQue < 1 Then
                        Exit While
                    Else
                        If sw.GetElapsed > nTimeout Then
                            Rts = False
                            Return WRITE_ERR_TIMEOUT
                        End If
                    End If
                    Thread.Sleep(1)
                End While


                ' The off delay gives the final bytes time to finish on the line before RTS falls.
                Thread.Sleep(m_RTSOffDelay)
                Rts = False
            Else

                ' Without line control nothing waits for the queue to drain, so success here means
                ' only that WriteFile succeeded, and nTimeout is not used.
                Dim OS As New OVERLAPPED
                nResult = WriteFile(mhRS, byteArrWrite, byteArrWrite.Length, nBytesWritten, OS)

                If nResult = 0 Then Return WRITE_ERR_TIMEOUT

            End If

        Catch ex As Exception
            Return WRITE_ERR_TIMEOUT
        End Try
        Return WRITE_ERR_SUCCESS
    End Function

    ''' <summary>
    ''' ASCIIEncoding turns each character outside 7-bit ASCII into '?', so only ASCII text is sent
    ''' unchanged.
    ''' </summary>
    Public Function Write(ByVal strWrite As String, ByVal nTimeout As Integer) As Integer
        Dim byteArrWrite As Byte()

        Dim myEncoder As New System.Text.ASCIIEncoding()
        byteArrWrite = myEncoder.GetBytes(strWrite)

        Return WriteCommBlock(byteArrWrite, nTimeout)
    End Function


    ''' <summary>
    ''' Measures wall-clock milliseconds from Now, so the result follows the system clock and shifts
    ''' if the clock is changed during a wait.
    ''' </summary>
    Protected Class SerialMsecTimer
        Dim dtStart As DateTime

        Public Sub StartElapsed()
            dtStart = Now
        End Sub

        Public Function GetElapsed() As Integer
            Dim i As Integer

            Try
                i = CInt(Now.Subtract(dtStart).TotalMilliseconds)
            Catch
                ' The result is -1 when the elapsed span does not fit in an Integer, for example
                ' when StartElapsed was never called and dtStart is still DateTime.MinValue.
                i = -1
            End Try
            Return i
        End Function
    End Class

    ''' <summary>
    ''' Bit values reported by GetCommModemStatus; several can be set at once, as the Integer from
    ''' CheckLineStatus shows.
    ''' </summary>
    <System.FlagsAttribute()> _
    Public Enum ModemStatusBits
        ClearToSendOn = &H10
        DataSetReadyOn = &H20
        RingIndicatorOn = &H40
        CarrierDetect = &H80
    End Enum

End Class
