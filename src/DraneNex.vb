' Turns this component into a Modbus slave that answers masters over one serial link (psClient) or
' over TCP clients accepted by m_Listener, serving coil and register tables kept per station in
' SlaveMemList. Received bytes go through CheckQueue, which cuts them into frames, then
' HandleSlaveMsg, which checks the framing and checksum and strips it, then ProcessRecievedMsg,
' which reads or writes the tables, and finally SendSlaveReply, which frames and queues the
' answer. The current request lives in shared fields (m_PLCFunction, m_memType, m_startAddr,
' m_dataLength, mData, mDataByte, m_bufData, m_bufOut) that ProcessRecievedMsg fills and
' SendSlaveReply reads, so every connection uses the same working state. Callers set the link and
' protocol properties and call AddPLCAddr for each station, then call Open for serial or
' StartServer for TCP, and Close to stop both. Results come back through the Outcome event, and
' the Info* properties read back the table chosen by PLCAddr and MemType.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Net.Sockets

Partial Public Class DraneNex
    Inherits Component
    ''' <summary>
    ''' Serial channel configured and started by Open; WithEvents ties its MsgRecieved and
    ''' CommResult events to the handlers near the end of the class. StartServer also sets its
    ''' Connected flag, so Connected reads True in TCP server mode.
    ''' </summary>
    Private WithEvents psClient As New ParCommClient()
    ''' <summary>
    ''' UI-thread timer whose Tick drops dead TCP clients and accepts at most one pending connection
    ''' each time it fires. StartServer enables it and CloseServer disables it.
    ''' </summary>
    Private WithEvents m_tmrListen As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Raised with the bytes just received as two-digit uppercase hex pairs, before any framing,
    ''' and only while ShowMsg is True.
    ''' </summary>
    Public Event RXComplete(ByVal strIn As String)
    ''' <summary>
    ''' Raised by FireOutcome with each result code: success after a reply is queued, a framing,
    ''' checksum or link error, or 109 when ProcessRecievedMsg refuses a request.
    ''' </summary>
    Public Event Outcome(ByVal Result As Integer)
    ''' <summary>
    ''' Raised with the reply frame as hex pairs just before it is queued, only while ShowMsg is
    ''' True.
    ''' </summary>
    Public Event TXComplete(ByVal strOut As String)
    Private Const MAXNUMPLCADDRESSES As Integer = 247
    Private Const DIAG_LENGTH As Integer = 2000
    ''' <summary>
    ''' Arrays declared with this bound have BUFF_LENGTH + 1 elements (indices 0 to 2000), and
    ''' DataLength is clamped to the same value.
    ''' </summary>
    Private Const BUFF_LENGTH As Integer = 2000
    ''' <summary>
    ''' Created by StartTimeout only when Nothing, and disposed and reset to Nothing by StopTimeout
    ''' so that a later start builds a new one.
    ''' </summary>
    Private m_thtmTimeout As System.Threading.Timer
    ''' <summary>
    ''' Polling timer handled like m_thtmTimeout, but through StartScanning and StopScanning, with
    ''' PollingInterval as its period.
    ''' </summary>
    Private m_thtmScan As System.Threading.Timer
    Private pConv As New ParConverter()
    ''' <summary>
    ''' Reply frame being built; for TCP the six-byte header sits at the front, and its length field
    ''' at offset 4 is filled in only after the body is complete.
    ''' </summary>
    Private m_bufOut(BUFF_LENGTH) As Byte
    ''' <summary>
    ''' Raw bytes staged for echoing back: the diagnostic sub-function and data, the four value
    ''' bytes of an Enron single register write, or the custom-function body. ClearDataBuffer zeroes
    ''' it at Open and before every read reply.
    ''' </summary>
    Private m_bufData(BUFF_LENGTH) As Byte
    ''' <summary>
    ''' Frame length that CheckQueue waits for before handing a frame on; it is set again for each
    ''' frame from the function code or the TCP length field.
    ''' </summary>
    Private m_Expected As Integer
    ''' <summary>
    ''' 0 makes CheckQueue frame bytes as requests by function code; for RTU and TCP, 1 instead ends
    ''' a frame at the first byte equal to startByte. SendSlaveReply resets it to 0 after each
    ''' reply.
    ''' </summary>
    Private m_MsgType As Integer = 0
    Private m_MsgCheckpoint As Integer = 0
    Private m_MsgCheckpointLen As Integer = 1
    ''' <summary>
    ''' Transaction identifier bytes copied from each received TCP header and written back unchanged
    ''' as the first two bytes of the reply.
    ''' </summary>
    Private m_Transaction1 As Byte = 0
    Private m_Transaction2 As Byte = 0
    ''' <summary>
    ''' Port StartServer listens on; 502 is the registered Modbus TCP port.
    ''' </summary>
    Private m_IPPort As Integer = 502
    Private m_IPAddr As String = ""
    ''' <summary>
    ''' Parsed by StartServer with IPAddress.Parse, so it must hold a valid address before the
    ''' server starts.
    ''' </summary>
    Private m_LocalIPAddr As String = ""
    Private m_CommPort As Integer = 1
    Private m_devType As DeviceTypes
    Private m_ShowMsg As Boolean = False
    Private m_BaudRate As SerialSettings.BaudRate = SerialSettings.BaudRate.baud19200
    Private m_DataBits As SerialSettings.DataBits = SerialSettings.DataBits.dataBits8
    Private m_StopBits As SerialSettings.StopBits = SerialSettings.StopBits.stopBits1
    Private m_Parity As SerialSettings.Parity = SerialSettings.Parity.parityNone
    Private m_RTSMode As SerialSettings.RTSMode = SerialSettings.RTSMode.rtsEnable
    Private m_DTRMode As SerialSettings.DTRMode = SerialSettings.DTRMode.dtrEnable
    Private m_CTSOutFlow As Integer = 0
    Private m_DSROutFlow As Integer = 0
    Private m_LineControl As Boolean = False
    Private m_CTSEnable As Boolean = False
    Private m_RTSOffDelay As Integer = 0
    Private m_RTSOnDelay As Integer = 0
    ''' <summary>
    ''' Milliseconds; passed to psClient, to each accepted TCP client, and used as both the first
    ''' delay and the period of the timeout timer.
    ''' </summary>
    Private m_TimeOut As Integer = 1000
    ''' <summary>
    ''' Set by Open and RefreshInfo. FireOutcome clears it unless asked to keep it, and the receive
    ''' handlers clear it once complete frames are removed from the queue.
    ''' </summary>
    Private m_Busy As Boolean = False
    Private m_protocol As ProtocolTypes = ProtocolTypes.RTU
    ''' <summary>
    ''' Station whose tables the Info* properties read. SendSlaveReply overwrites it with the
    ''' station it just answered, so the readers follow the last served station.
    ''' </summary>
    Private m_PLCAddr As Byte = 1
    Private m_memType As MemTypes
    ''' <summary>
    ''' Table index of the current request after DecodeStartAddr has applied the ZeroBased offset;
    ''' EncodeStartAddr turns it back into the wire address for echoes.
    ''' </summary>
    Private m_startAddr As Integer = 1
    ''' <summary>
    ''' Item count of the current request. A read reply derives its byte count from it, and for
    ''' Enron registers it is doubled to count table slots.
    ''' </summary>
    Private m_dataLength As Short = 1
    Private m_RxCheckSum As Integer = 0
    Private m_TxCheckSum As Integer = 0
    Private m_PLCFunction As PLCFunctionTypes
    ''' <summary>
    ''' When True, GetDataSize and CalculateExpected count four bytes per register item instead of
    ''' two.
    ''' </summary>
    Private m_UseDWORD As Boolean = False
    ''' <summary>
    ''' False means the wire address is one less than the table index, so wire address 0 reaches
    ''' table slot 1.
    ''' </summary>
    Private m_ZeroBased As Boolean = False
    Private m_Result As Integer
    ''' <summary>
    ''' Byte-order flag passed to pConv for register values in reads and multiple writes. It is
    ''' stored inverted: the default True makes the public ReverseBytes read False.
    ''' </summary>
    Private m_ReverseBytes As Boolean = True
    Private m_strSent As String
    ''' <summary>
    ''' parCFCCodeOnly replaces the function code with CFCCode. parCFCSpecifyBytes also sends
    ''' GetDataSize bytes of m_bufData as the reply body and takes CFCExpected as the expected
    ''' length.
    ''' </summary>
    Private m_CFCMode As CFCModeTypes = CFCModeTypes.parCFCDisabled
    Private m_CFCExpected As Short = 0
    Private m_CFCCode As Byte = 0
    ''' <summary>
    ''' True from Open until the first FireOutcome; a nonzero result in that window closes the
    ''' component.
    ''' </summary>
    Private m_Connecting As Boolean
    Private m_PollingInterval As Integer = 0
    Private m_numRegs As Long
    Private m_ResponseDelay As Long
    Private MaxAddrElement As Short
    ''' <summary>
    ''' One MemAddrClass per station. Every lookup scans the list by PLCAddr, and AddPLCAddr keeps
    ''' addresses unique by resizing an existing entry instead of adding a second one.
    ''' </summary>
    Private SlaveMemList As New System.Collections.ArrayList()
    ''' <summary>
    ''' Station address from byte 0 of the request being served; SendSlaveReply writes it as the
    ''' reply's address byte.
    ''' </summary>
    Private mPlcAddr As Byte
    ''' <summary>
    ''' Register values for a read reply, or a single element holding the value a single write
    ''' echoes.
    ''' </summary>
    Private mData() As Short
    ''' <summary>
    ''' Coil bits packed for a read reply, bit 0 of byte 0 being the first coil requested.
    ''' </summary>
    Private mDataByte() As Byte
    ''' <summary>
    ''' Byte count sent ahead of packed coil data; for multiple writes it holds the request's own
    ''' byte count.
    ''' </summary>
    Private mByteCount As Byte
    ''' <summary>
    ''' The constructor sets this to False, so the request cap applies only after Demo is set to
    ''' True.
    ''' </summary>
    Private m_Demo As Boolean = True
    ''' <summary>
    ''' Counts requests accepted while Demo is True; once it reaches MAX_DEMO_CTR (300),
    ''' ProcessRecievedMsg refuses further requests.
    ''' </summary>
    Private m_DemoCounter As Integer = 0
    Private Const MAX_DEMO_CTR As Integer = 300
    Private m_Listener As TcpListener
    Private m_ArrClients As New System.Collections.ArrayList
    ''' <summary>
    ''' Tick accepts no new client while m_ArrClients holds this many.
    ''' </summary>
    Private m_MaxConnections As Integer = 10
    ''' <summary>
    ''' Passed to each accepted TCP client as its DeadTime; the serial client gets 0 in Open.
    ''' </summary>
    Private m_DeadTime As Integer = 0

    ''' <summary>
    ''' Copies the serial settings into psClient and starts its thread. The connection result
    ''' arrives later through psClient_CommResult and FireOutcome, and because m_Connecting is set,
    ''' a failure then calls Close.
    ''' </summary>
    Public Sub Open()
        ' The enum value is taken as an ordinal and mapped to bits per second, for example 6 to
        ' 9600 and 12 to 115200.
        psClient.BaudRate = GetBaudRateIdx(m_BaudRate)
        psClient.SerialPort = m_CommPort
        ' Ordinals 0 to 4 map to 4 to 8 data bits, and anything else to 8.
        psClient.Databits = GetDataBitsIdx(m_DataBits)
        psClient.Parity = m_Parity
        psClient.StopBits = m_StopBits
        psClient.RTSMode = m_RTSMode
        psClient.DTRMode = m_DTRMode
        psClient.CTSOutFlow = Me.m_CTSOutFlow
        psClient.DSROutFlow = Me.m_DSROutFlow
        ' Software flow control is always off for the serial link.
        psClient.XonXoff = 0
        psClient.LineControl = Me.m_LineControl
        psClient.CTSEnable = Me.m_CTSEnable
        psClient.RTSOffDelay = Me.m_RTSOffDelay
        psClient.RTSOnDelay = Me.m_RTSOnDelay
        psClient.CommType = ComTypes.Serial
        psClient.Timeout = m_TimeOut
        psClient.DeadTime = 0
        ' CONNECT makes SendSlaveReply send nothing until a received request sets a real function.
        m_PLCFunction = PLCFunctionTypes.CONNECT
        ClearDataBuffer()
        m_Busy = True
        m_Connecting = True
        psClient.StartThread()
    End Sub
    Public Sub New()
        m_Demo = False
    End Sub
    ''' <summary>
    ''' Clears m_Connecting before stopping the threads, so a failure reported during shutdown does
    ''' not make FireOutcome call Close again. Then stops polling, the serial thread and the TCP
    ''' server.
    ''' </summary>
    Public Sub Close()
        m_Busy = False
        m_Connecting = False
        StopScanning()
        psClient.StopThread()
        CloseServer()
    End Sub
    Public Property Demo() As Boolean
        Get
            Demo = m_Demo
        End Get
        Set(ByVal Value As Boolean)
            m_Demo = Value
        End Set
    End Property
    Public ReadOnly Property Connected() As Boolean
        Get
            ' Reflects psClient's flag, which StartServer sets True even though no serial port is
            ' open.
            Connected = psClient.Connected
        End Get
    End Property
    Public Property CommPort() As Integer
        Get
            CommPort = m_CommPort
        End Get
        Set(ByVal Value As Integer)
            m_CommPort = Value
        End Set
    End Property
    Public Property LocalIPAddr() As String
        Get
            LocalIPAddr = m_LocalIPAddr
        End Get
        Set(ByVal Value As String)
            m_LocalIPAddr = Value
        End Set
    End Property
    Public Property IPPort() As Integer
        Get
            IPPort = m_IPPort
        End Get
        Set(ByVal Value As Integer)
            m_IPPort = Value
        End Set
    End Property
    Public Property BaudRate() As SerialSettings.BaudRate
        Get
            BaudRate = m_BaudRate
        End Get
        Set(ByVal Value As SerialSettings.BaudRate)
            m_BaudRate = Value
        End Set
    End Property
    Public Property DataBits() As SerialSettings.DataBits
        Get
            DataBits = m_DataBits
        End Get
        Set(ByVal Value As SerialSettings.DataBits)
            m_DataBits = Value
        End Set
    End Property
    Public Property StopBits() As SerialSettings.StopBits
        Get

            StopBits = m_StopBits
        End Get
        Set(ByVal Value As SerialSettings.StopBits)
            m_StopBits = Value
        End Set
    End Property
    Public Property Parity() As SerialSettings.Parity
        Get
            Parity = m_Parity
        End Get
        Set(ByVal Value As SerialSettings.Parity)
            m_Parity = Value
        End Set
    End Property
    Public Property RTSMode() As SerialSettings.RTSMode
        Get
            RTSMode = m_RTSMode
        End Get
        Set(ByVal Value As SerialSettings.RTSMode)
            m_RTSMode = Value
        End Set
    End Property
    Public Property DTRMode() As SerialSettings.DTRMode
        Get
            DTRMode = m_DTRMode
        End Get
        Set(ByVal Value As SerialSettings.DTRMode)
            m_DTRMode = Value
        End Set
    End Property
    Public Property CTSOutFlow() As Boolean
        Get
            ' Kept as 0 or 1 because psClient takes an integer; any nonzero stored value reads as
            ' True.
            CTSOutFlow = CBool(m_CTSOutFlow)
        End Get
        Set(ByVal Value As Boolean)
            m_CTSOutFlow = CInt(IIf(Value, 1, 0))
        End Set
    End Property
    Public Property DSROutFlow() As Boolean
        Get
            DSROutFlow = CBool(m_DSROutFlow)
        End Get
        Set(ByVal Value As Boolean)
            m_DSROutFlow = CInt(IIf(Value, 1, 0))
        End Set
    End Property
    Public Property LineControl() As Boolean
        Get
            LineControl = m_LineControl
        End Get
        Set(ByVal Value As Boolean)
            m_LineControl = Value
        End Set
    End Property
    Public Property CTSEnable() As Boolean
        Get
            CTSEnable = m_CTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_CTSEnable = Value
        End Set
    End Property
    Public ReadOnly Property CTSDelay() As Integer
        Get
            CTSDelay = psClient.CTSDelay
        End Get
    End Property
    Public ReadOnly Property LineStatus() As Integer
        Get
            LineStatus = psClient.SerialLineStatus
        End Get
    End Property
    Public Property RTSOffDelay() As Integer
        Get
            RTSOffDelay = m_RTSOffDelay
        End Get
        Set(ByVal Value As Integer)
            m_RTSOffDelay = Value
        End Set
    End Property
    Public Property RTSOnDelay() As Integer
        Get
            RTSOnDelay = m_RTSOnDelay
        End Get
        Set(ByVal Value As Integer)
            m_RTSOnDelay = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting it updates psClient at once. TCP clients accepted later take the new value, while
    ''' those already connected keep theirs.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            TimeOut = m_TimeOut
        End Get
        Set(ByVal Value As Integer)
            m_TimeOut = Value
            psClient.Timeout = m_TimeOut
        End Set
    End Property
    ''' <summary>
    ''' A positive value starts the polling timer, and zero or less stops it. A timer already
    ''' running keeps its old period, because StartScanning does nothing while one exists.
    ''' </summary>
    Public Property PollingInterval() As Integer
        Get
            PollingInterval = m_PollingInterval
        End Get
        Set(ByVal Value As Integer)
            m_PollingInterval = Value
            If m_PollingInterval > 0 Then
                StartScanning()
            Else
                StopScanning()
            End If
        End Set
    End Property


    Public Property CFCMode() As CFCModeTypes
        Get
            CFCMode = m_CFCMode
        End Get
        Set(ByVal Value As CFCModeTypes)
            m_CFCMode = Value
        End Set
    End Property

    Public Property CFCExpected() As Short
        Get
            CFCExpected = m_CFCExpected
        End Get
        Set(ByVal Value As Short)
            m_CFCExpected = Value
        End Set
    End Property

    Public Property CFCCode() As Byte
        Get
            CFCCode = m_CFCCode
        End Get
        Set(ByVal Value As Byte)
            m_CFCCode = Value
        End Set
    End Property
    Public Property ShowMsg() As Boolean
        Get
            ShowMsg = m_ShowMsg
        End Get
        Set(ByVal Value As Boolean)
            m_ShowMsg = Value
        End Set
    End Property
    ''' <summary>
    ''' Table index of the last request served, that is, after the ZeroBased offset.
    ''' </summary>
    Public ReadOnly Property StartAddr() As Integer
        Get
            StartAddr = m_startAddr
        End Get
    End Property
    Public Property Protocol() As ProtocolTypes
        Get
            Protocol = m_protocol
        End Get
        Set(ByVal Value As ProtocolTypes)
            m_protocol = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Byte through CByte, so a value outside 0 to 255 throws OverflowException.
    ''' </summary>
    Public Property PLCAddr() As Short
        Get
            PLCAddr = m_PLCAddr
        End Get
        Set(ByVal Value As Short)
            m_PLCAddr = CByte(Value)
        End Set
    End Property

    Public Property PLCFunction() As PLCFunctionTypes
        Get
            PLCFunction = m_PLCFunction
        End Get
        Set(ByVal Value As PLCFunctionTypes)
            m_PLCFunction = Value
        End Set
    End Property

    Public Property MemType() As MemTypes
        Get
            MemType = m_memType
        End Get
        Set(ByVal Value As MemTypes)
            m_memType = Value
        End Set
    End Property

    Public Property DeviceType() As DeviceTypes
        Get
            DeviceType = m_devType
        End Get
        Set(ByVal Value As DeviceTypes)
            m_devType = Value
        End Set
    End Property

    Public ReadOnly Property Busy() As Boolean
        Get
            Busy = m_Busy
        End Get
    End Property

    ''' <summary>
    ''' Returns and stores the inverse of m_ReverseBytes, so the public sense is opposite to the
    ''' flag passed to pConv.
    ''' </summary>
    Public Property ReverseBytes() As Boolean
        Get
            ReverseBytes = Not m_ReverseBytes
        End Get
        Set(ByVal Value As Boolean)
            m_ReverseBytes = Not Value
        End Set
    End Property

    Public Property ZeroBased() As Boolean
        Get
            ZeroBased = m_ZeroBased
        End Get
        Set(ByVal Value As Boolean)
            m_ZeroBased = Value
        End Set
    End Property

    ''' <summary>
    ''' Clamped to 0 through BUFF_LENGTH, so a negative value becomes 0 and 5000 becomes 2000.
    ''' </summary>
    Public Property DataLength() As Short
        Get
            DataLength = m_dataLength
        End Get
        Set(ByVal Value As Short)
            m_dataLength = Value
            If m_dataLength < 0 Then m_dataLength = 0
            If m_dataLength > BUFF_LENGTH Then m_dataLength = BUFF_LENGTH
        End Set
    End Property


    Public Property Result() As Integer
        Get
            Result = m_Result
        End Get
        Set(ByVal Value As Integer)
            m_Result = Value
        End Set
    End Property

    ''' <summary>
    ''' Checksum of the last frame built: the 16-bit CRC for RTU or the 8-bit LRC for ASCII.
    ''' </summary>
    Public ReadOnly Property TxCheckSum() As Integer
        Get
            TxCheckSum = m_TxCheckSum
        End Get
    End Property

    ''' <summary>
    ''' Checksum computed over the last received frame, in the same form as TxCheckSum.
    ''' </summary>
    Public ReadOnly Property RxCheckSum() As Integer
        Get
            RxCheckSum = m_RxCheckSum
        End Get
    End Property
    ''' <summary>
    ''' Measures elapsed milliseconds from Environment.TickCount. StopElapsed returns the difference
    ''' since StartElapsed, or -1 if the subtraction throws, as an overflow would.
    ''' </summary>
    Protected Class ParMsecTimer
        Private m_Start As Integer
        Public Enabled As Boolean
        Public Initialized As Boolean
        Public Sub StartElapsed()
            m_Start = Environment.TickCount
        End Sub
        Public Function StopElapsed() As Integer
            Try
                StopElapsed = Environment.TickCount - m_Start
            Catch
                StopElapsed = -1
            End Try
        End Function
    End Class
    ''' <summary>
    ''' The four tables of one station: packed coil bytes for types 0 and 1 and Short registers for
    ''' types 3 and 4. Each register table has nSize + 1 slots, indices 0 to nSize. Each coil table
    ''' has CType(nSize / 8) + 1 bytes after VB's banker's rounding, for example 13 bytes for nSize
    ''' 100, which always covers bits 0 to nSize.
    ''' </summary>
    Protected Class MemAddrClass
        Private cPLCAddr As Integer
        Private cMemType_0() As Byte
        Private cMemType_1() As Byte
        Private cMemType_3() As Short
        Private cMemType_4() As Short
        ''' <summary>
        ''' Highest table index a request may reach; ProcessRecievedMsg rejects a request whose last
        ''' slot lies beyond it.
        ''' </summary>
        Public RegCount As Integer
        Public Sub New(ByVal nPLCAddr As Integer, ByVal nSize As Integer, Optional ByVal nClear As Boolean = False)
            cPLCAddr = nPLCAddr
            ReDim cMemType_0(CType(nSize / 8, Integer))
            ReDim cMemType_1(CType(nSize / 8, Integer))
            ReDim cMemType_3(nSize)
            ReDim cMemType_4(nSize)
            RegCount = nSize
        End Sub
        Public Property PLCAddr() As Integer
            Get
                Try
                    PLCAddr = cPLCAddr
                Catch ex As Exception
                End Try
            End Get
            Set(ByVal Value As Integer)
                cPLCAddr = Value
            End Set
        End Property
        ''' <summary>
        ''' Default property, so objItem(n) indexes the packed output-coil bytes.
        ''' </summary>
        Default Public Property MemType_0(ByVal nIndex As Integer) As Byte
            Get
                MemType_0 = cMemType_0(nIndex)
            End Get
            Set(ByVal Value As Byte)
                cMemType_0(nIndex) = Value
            End Set
        End Property
        Public Property MemType_1(ByVal nIndex As Integer) As Byte
            Get
                MemType_1 = cMemType_1(nIndex)
            End Get
            Set(ByVal Value As Byte)
                cMemType_1(nIndex) = Value
            End Set
        End Property
        Public Property MemType_3(ByVal nIndex As Integer) As Short
            Get
                MemType_3 = cMemType_3(nIndex)
            End Get
            Set(ByVal Value As Short)
                cMemType_3(nIndex) = Value
            End Set
        End Property
        Public Property MemType_4(ByVal nIndex As Integer) As Short
            Get
                MemType_4 = cMemType_4(nIndex)
            End Get
            Set(ByVal Value As Short)
                cMemType_4(nIndex) = Value
            End Set
        End Property

        ''' <summary>
        ''' ReDim without Preserve, so resizing discards every value the station held.
        ''' </summary>
        Public Function RedimMemTypes(ByVal nSize As Integer) As Short
            ReDim cMemType_0(CType(nSize / 8, Integer))
            ReDim cMemType_1(CType(nSize / 8, Integer))
            ReDim cMemType_3(nSize)
            ReDim cMemType_4(nSize)
            RegCount = nSize
        End Function
    End Class

    ''' <summary>
    ''' Reads one bit of the table chosen by MemType for station PLCAddr. Coil tables hold 8 bits a
    ''' byte and registers 16 bits a Short, so Index 21 is byte 2, bit 5 for coils and register 1,
    ''' bit 5 for registers. An unknown station or an out-of-range index yields False, because the
    ''' exception is swallowed and the getter returns its default.
    ''' </summary>
    Default Public ReadOnly Property InfoBoolean(ByVal Index As Integer) As Boolean
        Get
            Dim objItem As MemAddrClass
            Dim byteInd As Integer
            Dim bitInd As Short
            Try
                For Each objItem In SlaveMemList
                    If objItem.PLCAddr = m_PLCAddr Then
                        Select Case (m_memType)
                            Case (MemTypes.OutputCoils_0)
                                ' Int floors the quotient, and the bit index is the remainder.
                                byteInd = CType(Int(Index / 8), Integer)
                                bitInd = CType(Index - (8 * byteInd), Short)
                                Return CBool((pConv.GetBit(objItem.MemType_0(byteInd), bitInd)))
                            Case (MemTypes.InputCoils_1)
                                byteInd = CType(Int(Index / 8), Integer)
                                bitInd = CType(Index - (8 * byteInd), Short)
                                Return CBool((pConv.GetBit(objItem.MemType_1(byteInd), bitInd)))
                            Case (MemTypes.InputRegisters_3)
                                byteInd = CType(Int(Index / 16), Integer)
                                bitInd = CType(Index - (16 * byteInd), Short)
                                Return CBool((pConv.GetBit(objItem.MemType_3(byteInd), bitInd)))
                            Case (MemTypes.HoldingRegisters_4)
                                byteInd = CType(Int(Index / 16), Integer)
                                bitInd = CType(Index - (16 * byteInd), Short)
                                Return CBool((pConv.GetBit(objItem.MemType_4(byteInd), bitInd)))
                        End Select
                    End If
                Next
            Catch ex As Exception
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Coil tables return the packed byte itself. A register table yields one of the two bytes
    ''' pConv.GetBytes gives for register Index \ 2, so Index 5 is byte 1 of register 2. Nothing
    ''' here catches exceptions, so an out-of-range index throws, while an unknown station returns
    ''' 0.
    ''' </summary>
    Public ReadOnly Property InfoByte(ByVal Index As Integer) As Byte
        Get
            Dim objItem As MemAddrClass
            Dim wrkInd As Integer
            Dim arr() As Byte

            For Each objItem In SlaveMemList
                If objItem.PLCAddr = m_PLCAddr Then
                    Select Case (m_memType)
                        Case (MemTypes.OutputCoils_0)
                            Return objItem.MemType_0(Index)
                        Case (MemTypes.InputCoils_1)
                            Return objItem.MemType_1(Index)
                        Case (MemTypes.InputRegisters_3)
                            wrkInd = CType(Int(Index / 2), Integer)
                            arr = pConv.GetBytes(objItem.MemType_3(wrkInd))
                            Return arr(Index Mod 2)
                        Case (MemTypes.HoldingRegisters_4)
                            wrkInd = CType(Int(Index / 2), Integer)
                            arr = pConv.GetBytes(objItem.MemType_4(wrkInd))
                            Return arr(Index Mod 2)
                    End Select
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Register tables return the entry itself. Coil tables join packed bytes Index*2 and Index*2+1
    ''' through pConv.GetArrShort, so Index 3 uses bytes 6 and 7. Errors and unknown stations give
    ''' 0.
    ''' </summary>
    Public ReadOnly Property InfoShort(ByVal Index As Integer) As Short
        Get
            Dim objItem As MemAddrClass
            Dim arr(1) As Byte
            Try
                For Each objItem In SlaveMemList
                    If objItem.PLCAddr = m_PLCAddr Then
                        Select Case (m_memType)
                            Case (MemTypes.OutputCoils_0)
                                arr(0) = objItem.MemType_0(Index * 2)
                                arr(1) = objItem.MemType_0((Index * 2) + 1)
                                Return pConv.GetArrShort(arr, 0, True)
                            Case (MemTypes.InputCoils_1)
                                arr(0) = objItem.MemType_1(Index * 2)
                                arr(1) = objItem.MemType_1((Index * 2) + 1)
                                Return pConv.GetArrShort(arr, 0, True)
                            Case (MemTypes.InputRegisters_3)
                                Return objItem.MemType_3(Index)
                            Case (MemTypes.HoldingRegisters_4)
                                Return objItem.MemType_4(Index)
                        End Select
                    End If
                Next
            Catch ex As Exception
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds a Single from two table entries for station PLCAddr. Registers: entry Index goes into
    ''' hlpArrShort(1) and Index+1 into hlpArrShort(0) before pConv converts them. Coils: the four
    ''' bytes Index*2-1 through Index*2+2 are placed in reverse order. Errors and unknown stations
    ''' give 0.
    ''' </summary>
    Public ReadOnly Property InfoFloat(ByVal Index As Integer) As Single
        Get
            Dim objItem As MemAddrClass
            Dim hlpArrShort(1) As Short
            Dim hlpArrByte(3) As Byte
            Try
                For Each objItem In SlaveMemList
                    If objItem.PLCAddr = m_PLCAddr Then
                        Select Case (m_memType)
                            Case (MemTypes.OutputCoils_0)
                                hlpArrByte(3) = objItem.MemType_0((Index * 2) - 1)
                                hlpArrByte(2) = objItem.MemType_0(Index * 2)
                                hlpArrByte(1) = objItem.MemType_0((Index * 2) + 1)
                                hlpArrByte(0) = objItem.MemType_0((Index * 2) + 2)
                                Return pConv.GetArrSingle(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputCoils_1)
                                hlpArrByte(3) = objItem.MemType_1((Index * 2) - 1)
                                hlpArrByte(2) = objItem.MemType_1(Index * 2)
                                hlpArrByte(1) = objItem.MemType_1((Index * 2) + 1)
                                hlpArrByte(0) = objItem.MemType_1((Index * 2) + 2)

                                Return pConv.GetArrSingle(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputRegisters_3)

                                hlpArrShort(1) = objItem.MemType_3(Index)
                                hlpArrShort(0) = objItem.MemType_3(Index + 1)
                                Return pConv.GetArrSingleFromShort(hlpArrShort, 0, False, False)

                            Case (MemTypes.HoldingRegisters_4)
                                ' For an Enron device an address between 5000 and 8999 becomes a
                                ' slot pair, so 5003 reads slots 5006 and 5007.
                                If (m_devType = DeviceTypes.Enron) Then
                                    If (VerifyEnronDWAddress(Index)) Then
                                        Index = ConvertEnronIndex(Index)
                                    End If
                                End If
                                hlpArrShort(1) = objItem.MemType_4(Index)
                                hlpArrShort(0) = objItem.MemType_4(Index + 1)
                                Return pConv.GetArrSingleFromShort(hlpArrShort, 0, False, False)
                        End Select
                    End If
                Next
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same layout as InfoFloat, but pConv converts the same words or bytes into an Integer.
    ''' </summary>
    Public ReadOnly Property InfoInteger(ByVal Index As Integer) As Integer
        Get
            Dim objItem As MemAddrClass
            Dim hlpArrShort(1) As Short
            Dim hlpArrByte(3) As Byte
            Try
                For Each objItem In SlaveMemList
                    If objItem.PLCAddr = m_PLCAddr Then
                        Select Case (m_memType)
                            Case (MemTypes.OutputCoils_0)
                                hlpArrByte(3) = objItem.MemType_0((Index * 2) - 1)
                                hlpArrByte(2) = objItem.MemType_0(Index * 2)
                                hlpArrByte(1) = objItem.MemType_0((Index * 2) + 1)
                                hlpArrByte(0) = objItem.MemType_0((Index * 2) + 2)
                                Return pConv.GetArrInteger(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputCoils_1)
                                hlpArrByte(3) = objItem.MemType_1((Index * 2) - 1)
                                hlpArrByte(2) = objItem.MemType_1(Index * 2)
                                hlpArrByte(1) = objItem.MemType_1((Index * 2) + 1)
                                hlpArrByte(0) = objItem.MemType_1((Index * 2) + 2)

                                Return pConv.GetArrInteger(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputRegisters_3)

                                hlpArrShort(1) = objItem.MemType_3(Index)
                                hlpArrShort(0) = objItem.MemType_3(Index + 1)
                                Return pConv.GetArrIntegerFromShort(hlpArrShort, 0, False, False)

                            Case (MemTypes.HoldingRegisters_4)
                                If (m_devType = DeviceTypes.Enron) Then
                                    If (VerifyEnronDWAddress(Index)) Then
                                        Index = ConvertEnronIndex(Index)
                                    End If
                                End If
                                hlpArrShort(1) = objItem.MemType_4(Index)
                                hlpArrShort(0) = objItem.MemType_4(Index + 1)
                                Return pConv.GetArrIntegerFromShort(hlpArrShort, 0, False, False)
                        End Select
                    End If
                Next
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same as InfoFloat with the words in the other order: entry Index goes into hlpArrShort(0)
    ''' and Index+1 into hlpArrShort(1). For coil tables, each pair of bytes is swapped instead of
    ''' the whole set being reversed.
    ''' </summary>
    Public ReadOnly Property InfoModFloat(ByVal Index As Integer) As Single
        Get
            Dim objItem As MemAddrClass
            Dim hlpArrShort(1) As Short
            Dim hlpArrByte(3) As Byte
            Try
                For Each objItem In SlaveMemList
                    If objItem.PLCAddr = m_PLCAddr Then
                        Select Case (m_memType)
                            Case (MemTypes.OutputCoils_0)
                                hlpArrByte(1) = objItem.MemType_0((Index * 2) - 1)
                                hlpArrByte(0) = objItem.MemType_0(Index * 2)
                                hlpArrByte(3) = objItem.MemType_0((Index * 2) + 1)
                                hlpArrByte(2) = objItem.MemType_0((Index * 2) + 2)
                                Return pConv.GetArrSingle(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputCoils_1)
                                hlpArrByte(1) = objItem.MemType_1((Index * 2) - 1)
                                hlpArrByte(0) = objItem.MemType_1(Index * 2)
                                hlpArrByte(3) = objItem.MemType_1((Index * 2) + 1)
                                hlpArrByte(2) = objItem.MemType_1((Index * 2) + 2)

                                Return pConv.GetArrSingle(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputRegisters_3)

                                hlpArrShort(0) = objItem.MemType_3(Index)
                                hlpArrShort(1) = objItem.MemType_3(Index + 1)
                                Return pConv.GetArrSingleFromShort(hlpArrShort, 0, False, False)

                            Case (MemTypes.HoldingRegisters_4)
                                If (m_devType = DeviceTypes.Enron) Then
                                    If (VerifyEnronDWAddress(Index)) Then
                                        Index = ConvertEnronIndex(Index)
                                    End If
                                End If
                                hlpArrShort(0) = objItem.MemType_4(Index)
                                hlpArrShort(1) = objItem.MemType_4(Index + 1)
                                Return pConv.GetArrSingleFromShort(hlpArrShort, 0, False, False)
                        End Select
                    End If
                Next
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Word-swapped Integer counterpart of InfoInteger, with the same ordering as InfoModFloat.
    ''' </summary>
    Public ReadOnly Property InfoModInteger(ByVal Index As Integer) As Integer
        Get
            Dim objItem As MemAddrClass
            Dim hlpArrShort(1) As Short
            Dim hlpArrByte(3) As Byte
            Try
                For Each objItem In SlaveMemList
                    If objItem.PLCAddr = m_PLCAddr Then
                        Select Case (m_memType)
                            Case (MemTypes.OutputCoils_0)
                                hlpArrByte(1) = objItem.MemType_0((Index * 2) - 1)
                                hlpArrByte(0) = objItem.MemType_0(Index * 2)
                                hlpArrByte(3) = objItem.MemType_0((Index * 2) + 1)
                                hlpArrByte(2) = objItem.MemType_0((Index * 2) + 2)
                                Return pConv.GetArrInteger(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputCoils_1)
                                hlpArrByte(1) = objItem.MemType_1((Index * 2) - 1)
                                hlpArrByte(0) = objItem.MemType_1(Index * 2)
                                hlpArrByte(3) = objItem.MemType_1((Index * 2) + 1)
                                hlpArrByte(2) = objItem.MemType_1((Index * 2) + 2)

                                Return pConv.GetArrInteger(hlpArrByte, 0, False, False)
                            Case (MemTypes.InputRegisters_3)

                                hlpArrShort(0) = objItem.MemType_3(Index)
                                hlpArrShort(1) = objItem.MemType_3(Index + 1)
                                Return pConv.GetArrIntegerFromShort(hlpArrShort, 0, False, False)

                            Case (MemTypes.HoldingRegisters_4)
                                If (m_devType = DeviceTypes.Enron) Then
                                    If (VerifyEnronDWAddress(Index)) Then
                                        Index = ConvertEnronIndex(Index)
                                    End If
                                End If
                                hlpArrShort(0) = objItem.MemType_4(Index)
                                hlpArrShort(1) = objItem.MemType_4(Index + 1)
                                Return pConv.GetArrIntegerFromShort(hlpArrShort, 0, False, False)
                        End Select
                    End If
                Next
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Property ResponseDelay() As Long
        Get
            ResponseDelay = m_ResponseDelay
        End Get
        Set(ByVal Value As Long)
            m_ResponseDelay = Value
        End Set
    End Property
    ''' <summary>
    ''' Appends every station address to the caller's list without clearing it first, in the order
    ''' they were added, and returns how many were appended.
    ''' </summary>
    Public Function GetPLCAddrList(ByRef mAddrList As System.Collections.ArrayList) As Short
        Dim objItem As MemAddrClass
        Dim retNum As Short
        For Each objItem In SlaveMemList
            retNum = retNum + 1
            mAddrList.Add(objItem.PLCAddr)
        Next
        Return retNum
    End Function
    ''' <summary>
    ''' Registers station mPLCAddr with room for mSize items in each of its four tables. A bad
    ''' address or size leaves the list untouched. mClear empties the list first, so the new station
    ''' becomes the only one.
    ''' </summary>
    Public Function AddPLCAddr(ByVal mPLCAddr As Integer, ByVal mSize As Integer, Optional ByVal mClear As Boolean = False) As Short
        Dim objItem As MemAddrClass
        Dim bFound As Boolean
        If mPLCAddr <= 0 Or mPLCAddr >= 256 Then Return 0 'PLC Addres must be between 1-255
        If mSize <= 0 Or mSize > 65535 Then Return 0 'Size between 1-65535
        If mClear = True Then SlaveMemList.Clear()
        ' An empty list needs no duplicate search.
        If SlaveMemList.Count = 0 Then
            Dim NewEntry As New MemAddrClass(mPLCAddr, mSize, False)
            SlaveMemList.Add(NewEntry)
            Exit Function
        End If
        For Each objItem In SlaveMemList
            ' A known address is resized in place, which wipes its current data; a second entry is
            ' never added.
            If objItem.PLCAddr = mPLCAddr Then
                bFound = True
                objItem.RedimMemTypes(mSize)
                Exit For
            End If
        Next
        If bFound = False Then 'We did not have the entry so I am going to add it
            Dim NewEntry As New MemAddrClass(mPLCAddr, mSize, False)
            SlaveMemList.Add(NewEntry)
        End If
    End Function
    ''' <summary>
    ''' Ordinal of SerialSettings.BaudRate to bits per second; ordinals outside 0 to 14 fall back to
    ''' 19200.
    ''' </summary>
    Private Function GetBaudRateIdx(ByVal BaudIndex As Integer) As Integer
        Select Case BaudIndex
            Case 0
                GetBaudRateIdx = 110
            Case 1
                GetBaudRateIdx = 300
            Case 2
                GetBaudRateIdx = 600
            Case 3
                GetBaudRateIdx = 1200
            Case 4
                GetBaudRateIdx = 2400
            Case 5
                GetBaudRateIdx = 4800
            Case 6
                GetBaudRateIdx = 9600
            Case 7
                GetBaudRateIdx = 14400
            Case 8
                GetBaudRateIdx = 19200
            Case 9
                GetBaudRateIdx = 38400
            Case 10
                GetBaudRateIdx = 56000
            Case 11
                GetBaudRateIdx = 57600
            Case 12
                GetBaudRateIdx = 115200
            Case 13
                GetBaudRateIdx = 128000
            Case 14
                GetBaudRateIdx = 256000
            Case Else
                GetBaudRateIdx = 19200
        End Select
    End Function

    ''' <summary>
    ''' Ordinal of SerialSettings.DataBits to a bit count, 0 to 4 giving 4 to 8, with anything else
    ''' giving 8.
    ''' </summary>
    Private Function GetDataBitsIdx(ByVal DBIndex As Integer) As Integer
        Select Case DBIndex
            Case 0 : GetDataBitsIdx = 4
            Case 1 : GetDataBitsIdx = 5
            Case 2 : GetDataBitsIdx = 6
            Case 3 : GetDataBitsIdx = 7
            Case 4 : GetDataBitsIdx = 8
            Case Else : GetDataBitsIdx = 8
        End Select
    End Function
    ''' <summary>
    ''' Only a component that is not busy starts a cycle: it sets Busy and clears the checksums and
    ''' the sent-frame text. No I/O starts here; Busy stays set until FireOutcome or a received
    ''' frame clears it.
    ''' </summary>
    Public Sub RefreshInfo()
        'This is called to refresh the information for Scanning or acquiring a single piece
        If m_Busy = False Then
            m_Busy = True
            m_TxCheckSum = 0
            m_RxCheckSum = 0
            m_strSent = ""

        End If
    End Sub
    ''' <summary>
    ''' The threading timer fires first after PollingInterval ms and then every PollingInterval ms,
    ''' on a thread-pool thread rather than the UI thread.
    ''' </summary>
    Private Sub StartScanning()
        If IsNothing(m_thtmScan) = True Then
            Dim oTimerDelegateCB As New System.Threading.TimerCallback(AddressOf Me.Scanning_Elapsed)
            m_thtmScan = New System.Threading.Timer(oTimerDelegateCB, Nothing, m_PollingInterval, m_PollingInterval)
        End If
    End Sub
    ''' <summary>
    ''' A tick while busy is skipped, so polls never overlap.
    ''' </summary>
    Private Sub Scanning_Elapsed(ByVal obj As Object)
        If m_Busy = False Then
            RefreshInfo()
        End If
    End Sub
    Private Sub StopScanning()
        ' Disposing and resetting to Nothing lets StartScanning create a fresh timer next time.
        If Not m_thtmScan Is Nothing Then
            m_thtmScan.Dispose()
        End If
        m_thtmScan = Nothing
    End Sub
    ''' <summary>
    ''' Fires after TimeOut ms and then every TimeOut ms until StopTimeout. Timeout_Elapsed reports
    ''' ERR_TIMEOUT only while busy, and that report clears Busy, so later ticks stay silent.
    ''' </summary>
    Private Sub StartTimeout()
        If IsNothing(m_thtmTimeout) = True Then
            Dim oTimerDelegateCB As New System.Threading.TimerCallback(AddressOf Me.Timeout_Elapsed)
            m_thtmTimeout = New System.Threading.Timer(oTimerDelegateCB, Nothing, m_TimeOut, m_TimeOut)
        End If
    End Sub
    Private Sub Timeout_Elapsed(ByVal obj As Object)
        If m_Busy = True Then
            FireOutcome(ErrorCodes.ERR_TIMEOUT)
        End If
    End Sub
    Private Sub StopTimeout()
        If Not m_thtmTimeout Is Nothing Then
            m_thtmTimeout.Dispose()
        End If
        m_thtmTimeout = Nothing
    End Sub
    ''' <summary>
    ''' Records and raises a result. A nonzero result while connecting first closes everything. Busy
    ''' is assigned only after the Outcome handlers return, so they still see the earlier value.
    ''' bStayBusy keeps Busy set after framing, checksum and exception errors.
    ''' </summary>
    Private Sub FireOutcome(ByVal nResult As Integer, Optional ByVal bStayBusy As Boolean = False)
        If m_Connecting And nResult <> 0 Then
            Close()
        End If
        m_Connecting = False
        m_Result = nResult
        RaiseEvent Outcome(nResult)
        m_Busy = bStayBusy
    End Sub
    ''' <summary>
    ''' Builds the reply to the request ProcessRecievedMsg decoded: an optional six-byte TCP header,
    ''' then the station address, the function code, and a body that depends on the function. The
    ''' frame is then wrapped for ASCII, RTU or TCP and queued on pc. A nonzero nException sends an
    ''' exception reply holding that code, such as 2 for an out-of-range address.
    ''' </summary>
    Private Sub SendSlaveReply(ByVal pc As ParCommClient, ByVal nException As Byte)
        Dim nIndex As Integer
        Dim nLen As Integer
        Dim nSize As Integer = 0
        Dim bException As Boolean = False
        If nException > 0 Then bException = True
        Dim crc As Byte()
        Dim crcs As String
        Dim strFrame As String
        Dim bufTx() As Byte

        If m_PLCFunction = PLCFunctionTypes.CONNECT Then Exit Sub
        ' A closed connection gets no reply; ERR_CONNCLOSED is raised instead.
        If pc.Connected = False Then
            FireOutcome(ErrorCodes.ERR_CONNCLOSED)
            Exit Sub
        End If
        Try

            pc.QueueClearAll()
            ' A raw write sends the first GetDataSize bytes of m_bufData, that is, m_dataLength
            ' And 255, as they stand, without address, function code or checksum.
            If m_PLCFunction = PLCFunctionTypes.RAW_BYTE_WRITE Then
                nLen = GetDataSize()
                ReDim bufTx(nLen - 1)
                nSize = InsertData(0, GetDataSize())
                For nIndex = 0 To UBound(bufTx, 1)
                    bufTx(nIndex) = m_bufOut(nIndex)
                Next
            Else
                Select Case m_protocol
                    Case ProtocolTypes.ModTCPIP
                        'Construct the header
                        ' Transaction
                        m_bufOut(nSize) = GetTransaction1()
                        nSize += 1
                        m_bufOut(nSize) = GetTransaction2()
                        nSize += 1
                        ' Protocol
                        m_bufOut(nSize) = 0
                        nSize += 1
                        m_bufOut(nSize) = 0
                        nSize += 1
                        ' Length
                        m_bufOut(nSize) = 0
                        nSize += 1
                        m_bufOut(nSize) = 0
                        nSize += 1
                End Select

                ' PLC Addr
                m_bufOut(nSize) = mPlcAddr
                nSize += 1

                ' Function code
                m_bufOut(nSize) = GetFunctionCode()
                ' Setting bit 7 marks an exception reply, so function 3 becomes 131 (hex 83).
                If bException = True Then
                    m_bufOut(nSize) = m_bufOut(nSize) Or 128
                End If
                nSize += 1

                ' In this mode the body is raw m_bufData, whatever the function.
                If m_CFCMode = CFCModeTypes.parCFCSpecifyBytes Then
                    nSize = InsertData(nSize, GetDataSize())
                Else
                    If (bException = True) Then
                        m_bufOut(nSize) = nException
                        nSize += 1
                    Else
                        Select Case m_PLCFunction

                            Case PLCFunctionTypes.DIAGNOSTIC
                                ' The reply echoes the sub-function and data, which
                                ' ProcessRecievedMsg left in m_bufData, back to the master.
                                nSize = InsertData(nSize, 4)

                            Case PLCFunctionTypes.WRITE_SINGLE

                                Select Case m_memType
                                    ' A coil single write echoes the wire address, then 255 or 0
                                    ' taken from the request's high value byte, then a zero byte,
                                    ' so FF 00 means on and 00 00 off.
                                    Case MemTypes.OutputCoils_0
                                        ' Write RefNum to return to master
                                        nSize = pConv.SetArr16(EncodeStartAddr(m_startAddr), m_bufOut, nSize, True)
                                        ' Add data, first byte, high byte of data
                                        If mData(0) = 255 Then
                                            m_bufOut(nSize) = 255
                                        Else
                                            m_bufOut(nSize) = 0
                                        End If
                                        nSize += 1
                                        ' Add zeros to fill out memory area
                                        m_bufOut(nSize) = 0
                                        nSize += 1
                                    Case MemTypes.HoldingRegisters_4
                                        ' Write RefNum to return to master
                                        nSize = pConv.SetArr16(EncodeStartAddr(m_startAddr), m_bufOut, nSize, True)

                                        ' Add data, first byte, high byte of data
                                        If (m_devType = DeviceTypes.Enron) Then
                                            nSize = InsertData(nSize, 4)
                                        Else
                                            nSize = pConv.SetArr16(mData(0), m_bufOut, nSize, True)
                                        End If
                                End Select
                            Case PLCFunctionTypes.READ
                                ' Zeroes m_bufData, not m_bufOut; the read body comes from mData
                                ' or mDataByte.
                                ClearDataBuffer()
                                ' If this is read, then ONLY add the data here
                                Select Case m_memType
                                    Case MemTypes.OutputCoils_0, MemTypes.InputCoils_1
                                        ' Coil read body: the byte count, then exactly mByteCount
                                        ' packed bytes.
                                        m_bufOut(nSize) = mByteCount
                                        nSize += 1
                                        For nIndex = 0 To UBound(mDataByte, 1)
                                            m_bufOut(nSize) = mDataByte(nIndex)
                                            nSize += 1
                                        Next
                                    Case MemTypes.InputRegisters_3, MemTypes.HoldingRegisters_4
                                        ' The byte count is two per register, so 10 registers send
                                        ' 20. Beyond 127 registers it no longer fits a byte, and 0
                                        ' is sent.
                                        If m_dataLength > 127 Then
                                            m_bufOut(nSize) = 0
                                        Else
                                            m_bufOut(nSize) = CByte(m_dataLength * 2)
                                        End If
                                        nSize += 1
                                        For nIndex = 0 To UBound(mData, 1)
                                            ' Each register is written as two bytes in the order
                                            ' m_ReverseBytes selects.
                                            nSize = pConv.SetArr16(mData(nIndex), m_bufOut, nSize, m_ReverseBytes)
                                        Next
                                End Select
                            Case PLCFunctionTypes.WRITE
                                ' A multiple write echoes the wire start address and the quantity
                                ' written.
                                nSize = pConv.SetArr16(EncodeStartAddr(m_startAddr), m_bufOut, nSize, True)
                                nSize = pConv.SetArr16(m_dataLength, m_bufOut, nSize, True)
                        End Select
                    End If
                End If

                Select Case (m_protocol)
                    Case ProtocolTypes.ASCII
                        ' ASCII frame: a colon, two hex characters per byte, two LRC characters,
                        ' then CR and LF, so 6 bytes make 17 characters.
                        nLen = (nSize * 2) + 5
                        ReDim bufTx(nLen - 1)
                        strFrame = ":"
                        For nIndex = 0 To nSize - 1
                            strFrame += Hex(m_bufOut(nIndex)).PadLeft(2, "0"c)
                        Next
                        For nIndex = 0 To strFrame.Length - 1
                            bufTx(nIndex) = Asc(strFrame.Substring(nIndex, 1))
                        Next
                        ' The LRC covers the 2*nSize hex characters after the colon, and its two
                        ' characters go just before CR LF.
                        CreateLRC(bufTx, nLen - 5, crcs, False)
                        bufTx(nLen - 4) = Asc(crcs.Substring(0, 1))
                        bufTx(nLen - 3) = Asc(crcs.Substring(1, 1))
                        bufTx(nLen - 2) = 13
                        bufTx(nLen - 1) = 10
                    Case ProtocolTypes.RTU
                        ' RTU frame: the nSize bytes followed by two CRC bytes, so bufTx has nSize
                        ' + 2 elements.
                        nLen = nSize - 1 + 2
                        ReDim bufTx(nLen)
                        For nIndex = 0 To nLen - 2
                            bufTx(nIndex) = m_bufOut(nIndex)
                        Next
                        CreateCRC(bufTx, bufTx.Length - 2, crc, False)
                        bufTx(UBound(bufTx, 1) - 1) = crc(0)
                        bufTx(UBound(bufTx, 1)) = crc(1)

                    Case ProtocolTypes.ModTCPIP
                        ' The length field counts the bytes after it, the unit id plus the PDU, so
                        ' a 13-byte reply for two registers carries 7.
                        pConv.SetArr16(CShort(nSize - 6), m_bufOut, 4, True)
                        ReDim bufTx(nSize - 1)
                        For nIndex = 0 To UBound(bufTx, 1)
                            bufTx(nIndex) = m_bufOut(nIndex)
                        Next
                End Select
            End If
            ' Returns framing to request mode and makes the Info* readers follow the station just
            ' served.
            m_MsgType = 0
            m_PLCAddr = mPlcAddr
            If m_ShowMsg = True Then
                m_strSent = ""
                For nIndex = 0 To UBound(bufTx, 1)
                    m_strSent += Hex(bufTx(nIndex)).PadLeft(2, "0"c)
                Next
                RaiseEvent TXComplete(m_strSent)
            End If
            QueueByteMsg(pc, bufTx)
            ' An exception reply raises no Outcome and leaves Busy as it was.
            If Not bException = True Then
                FireOutcome(ErrorCodes.ERR_SUCCESS)
            End If
        Catch ex As Exception
            ' Any failure while building, such as an index past m_bufOut, is reported as
            ' ERR_SYSTEM and nothing is queued.
            FireOutcome(ErrorCodes.ERR_SYSTEM)
        End Try
    End Sub

    ''' <summary>
    ''' Zeroes all BUFF_LENGTH + 1 staged bytes; Open calls it, and so does SendSlaveReply before a
    ''' read reply.
    ''' </summary>
    Public Sub ClearDataBuffer()
        Array.Clear(m_bufData, 0, m_bufData.GetLength(0))
    End Sub
    ''' <summary>
    ''' ASCII checksum: adds the value of each hex pair starting at index 1 over nLength characters,
    ''' then takes the two's complement and keeps the low 8 bits. Pairs 01 and 03 sum to 4; Not
    ''' gives FFFB, adding 1 gives FFFC, and masking gives FC, returned as "FC". bRX chooses whether
    ''' RxCheckSum or TxCheckSum records it.
    ''' </summary>
    Private Sub CreateLRC(ByVal bArr() As Byte, ByVal nLength As Integer, ByRef crc As String, ByVal bRX As Boolean)
        Dim lrc As Integer = 0
        Dim nIndex As Integer

        For nIndex = 1 To nLength - 1 Step 2
            ' Val with the &H prefix reads two characters as one hex byte.
            lrc += CInt(Val("&H" & Chr(bArr(nIndex)) & Chr(bArr(nIndex + 1))))
            lrc = lrc And &HFFFF
        Next
        lrc = (Not (lrc)) And &HFFFF
        lrc += 1
        lrc = lrc And &HFF

        If bRX = True Then
            m_RxCheckSum = lrc
        Else
            m_TxCheckSum = lrc
        End If

        crc = Hex(lrc).PadLeft(2, "0"c)
    End Sub
    ''' <summary>
    ''' Modbus CRC-16 over the first nLength bytes, starting from FFFF and using the reflected
    ''' polynomial A001. bRX chooses which checksum property records it, and crc receives the
    ''' value's bytes from pConv.GetBytes.
    ''' </summary>
    Protected Sub CreateCRC(ByVal bArr() As Byte, ByVal nLength As Integer, ByRef crc() As Byte, ByVal bRX As Boolean)
        Dim carry As Boolean
        Dim shiftBit As Integer
        ' Start with all 1s
        Dim crcf As Integer = &HFFFF
        Dim i As Integer
        Dim q As Integer
        For i = 0 To nLength - 1
            ' Only the low 8 bits take the XOR with the next byte; the high 8 bits are kept.
            q = (crcf And &HFF) Xor bArr(i)
            crcf = q Or (crcf And &HFF00)
            For shiftBit = 0 To 7
                If (crcf And &H1) <> 0 Then
                    carry = True
                Else
                    carry = False
                End If
                ' crcf stays between 0 and FFFF, so integer division by 2 acts as a logical right
                ' shift that drops the tested bit.
                crcf = crcf \ 2
                If (carry = True) Then
                    crcf = crcf Xor &HA001
                End If
            Next shiftBit
        Next i
        crcf = crcf And &HFFFF
        If bRX = True Then
            m_RxCheckSum = crcf
        Else
            m_TxCheckSum = crcf
        End If
        crc = pConv.GetBytes(crcf)
    End Sub
    ''' <summary>
    ''' Sets m_Expected for the reply a master would await. The function's byte count comes first,
    ''' for example 3 + 20 for a read of 10 registers, and the protocol framing is added after:
    ''' doubled plus 5 for ASCII, plus 2 for RTU, plus 6 for TCP. The same 10-register read over RTU
    ''' gives 25.
    ''' </summary>
    Private Function CalculateExpected() As Integer
        ' This function will calculate the expected number of bytes to recieve
        ' from the field device based upon the function that we want to call
        ' and the memory type we want to use

        Select Case m_PLCFunction
            Case PLCFunctionTypes.WRITE_SINGLE
                Select Case m_memType
                    Case MemTypes.OutputCoils_0
                        m_Expected = 6
                    Case MemTypes.HoldingRegisters_4
                        If (m_UseDWORD = True) Then
                            m_Expected = 8
                        Else
                            m_Expected = 6
                        End If
                End Select
            Case PLCFunctionTypes.READ
                ' Expected is a standard structure of
                ' 1 byte(function code) + 2 bytes (num bytes) + numbytes (1 word = 2 bytes)
                m_Expected = 3 + GetDataSize(True)
            Case PLCFunctionTypes.WRITE
                m_Expected = 6
            ' A raw write leaves m_Expected as it was before the protocol adjustment.
            Case PLCFunctionTypes.RAW_BYTE_WRITE
        End Select

        ' Protocol
        ' ModbusASCII - Start character 1 byte(:), 1 byte total length, 1 byte end characters (CRLF)
        ' Modbus RTU - 1 byte Checksum
        ' Modbus TCP/IP - 0 byte
        Select Case (m_protocol)
            Case ProtocolTypes.ASCII
                m_Expected = (m_Expected * 2) + 5
                m_MsgCheckpoint = 3
                m_MsgCheckpointLen = 2
            Case ProtocolTypes.RTU
                m_Expected = m_Expected + 2
                m_MsgCheckpoint = 1
                m_MsgCheckpointLen = 1
            Case ProtocolTypes.ModTCPIP
                m_Expected = m_Expected + 6
                m_MsgCheckpoint = 7
                m_MsgCheckpointLen = 1
        End Select

        ' An explicit CFCExpected replaces everything computed above.
        If m_CFCMode = CFCModeTypes.parCFCSpecifyBytes Then
            m_Expected = m_CFCExpected
            m_MsgCheckpoint = 0
        End If
    End Function
    ''' <summary>
    ''' Copies the first nSize staged bytes of m_bufData into m_bufOut at nPos and returns the next
    ''' free position, so nPos 2 with 4 bytes returns 6. Zero or negative sizes copy nothing.
    ''' </summary>
    Private Function InsertData(ByVal nPos As Integer, ByVal nSize As Integer) As Integer
        Dim nIndex As Integer
        If nSize > 0 Then
            For nIndex = 0 To nSize - 1
                m_bufOut(nPos + nIndex) = m_bufData(nIndex)
            Next
        End If
        InsertData = nPos + nSize
    End Function
    ''' <summary>
    ''' Bytes needed for m_dataLength items. Coils take one bit each, rounded up, so 10 coils take 2
    ''' bytes; registers take 2 bytes each, or 4 with m_UseDWORD. Unless bExpected, the result is
    ''' masked to a byte-count field, so 128 registers (256 bytes) give 0 and 300 bytes give 44.
    ''' </summary>
    Private Function GetDataSize(Optional ByVal bExpected As Boolean = False) As Short
        Dim nSize As Short
        If m_CFCMode = CFCModeTypes.parCFCSpecifyBytes Then
            nSize = m_dataLength
        Else
            Select Case m_PLCFunction
                Case PLCFunctionTypes.RAW_BYTE_WRITE
                    nSize = m_dataLength
                Case Else
                    Select Case m_memType
                        Case MemTypes.OutputCoils_0, MemTypes.InputCoils_1
                            ' Modbus data size, byte count = numbytes + (hasodd)
                            nSize = CShort(m_dataLength \ 8)
                            If (m_dataLength Mod 8) > 0 Then nSize += 1
                        Case MemTypes.InputRegisters_3, MemTypes.HoldingRegisters_4
                            ' Modbus data size, byte count = numwords * 2
                            If (m_UseDWORD = True) Then
                                nSize = CShort(m_dataLength * 4)
                            Else
                                nSize = CShort(m_dataLength * 2)
                            End If
                    End Select
            End Select
        End If
        If (nSize = 256 And bExpected = False) Then
            nSize = 0
        End If
        Try
            If bExpected = False Then
                Return CShort(nSize And 255)
            Else
                Return nSize
            End If
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The CFC modes send CFCCode. Otherwise the standard code is chosen for the function and
    ''' table, and any combination not listed falls through to 3.
    ''' </summary>
    Private Function GetFunctionCode() As Byte
        Select Case m_CFCMode
            Case CFCModeTypes.parCFCCodeOnly, CFCModeTypes.parCFCSpecifyBytes
                Return m_CFCCode
            Case Else
                Select Case m_PLCFunction
                    Case PLCFunctionTypes.DIAGNOSTIC
                        Return 8
                    Case PLCFunctionTypes.WRITE_SINGLE
                        Select Case m_memType
                            Case MemTypes.OutputCoils_0
                                Return 5
                            Case MemTypes.HoldingRegisters_4
                                Return 6
                        End Select
                    Case PLCFunctionTypes.READ
                        Select Case MemType
                            Case MemTypes.OutputCoils_0
                                Return 1
                            Case MemTypes.InputCoils_1
                                Return 2
                            Case MemTypes.InputRegisters_3
                                Return 4
                            Case MemTypes.HoldingRegisters_4
                                Return 3
                        End Select
                    Case PLCFunctionTypes.WRITE
                        Select Case MemType
                            Case MemTypes.OutputCoils_0
                                Return 15
                            Case MemTypes.HoldingRegisters_4
                                Return 16
                        End Select
                End Select
        End Select
        Return 3
    End Function
    ''' <summary>
    ''' Turns the wire address into a table index: the value pConv.Signed16 returns, plus 1 unless
    ''' ZeroBased. CShort throws if the sum exceeds 32767, and HandleSlaveMsg reports that as
    ''' ERR_SYSTEM.
    ''' </summary>
    Private Function DecodeStartAddr(ByVal nStartAddr As Integer) As Short
        Dim temp As Short = pConv.Signed16(nStartAddr)
        If m_ZeroBased = True Then
            Return temp
        Else
            Return CShort(temp + 1)
        End If
    End Function
    ' Encode the start address by correcting for base address offset
    Private Function EncodeStartAddr(ByVal nStart As Integer) As Short
        ' Echoes use this so the reply carries the address the master sent, not the table index.
        Dim temp As Short = pConv.Signed16(nStart)
        If m_ZeroBased = True Then
            Return temp
        Else
            Return CShort(temp - 1)
        End If
    End Function
    Private Function GetTransaction1() As Byte
        Return m_Transaction1
    End Function
    Private Function GetTransaction2() As Byte
        Return m_Transaction2
    End Function

    ''' <summary>
    ''' Encodes the text with the system default code page and queues it only on the serial client.
    ''' </summary>
    Private Sub QueueStringMsg(ByVal strMsg As String)
        'Use this message whenever you want to send text
        Dim arrMsg As Byte() = System.Text.Encoding.Default.GetBytes(strMsg.ToCharArray())
        psClient.QueueWrite(arrMsg)
    End Sub
    Private Sub QueueByteMsg(ByVal pc As ParCommClient, ByVal buf() As Byte)
        pc.QueueWrite(buf)
    End Sub
    ''' <summary>
    ''' Receives one complete frame from CheckQueue. Checks the start, end and checksum the protocol
    ''' requires, reduces the frame to bytes that begin with the station address, and rejects frames
    ''' whose function code has bit 7 set. Passes the rest to ProcessRecievedMsg; a refusal is
    ''' reported as 109.
    ''' </summary>
    Private Sub HandleSlaveMsg(ByVal pc As ParCommClient, ByVal bList As ArrayList)
        Dim crc() As Byte
        Dim i As Integer
        Dim n As Integer = 0
        Dim m As Integer = 0
        Dim rxm As Integer
        Dim crcs As String
        Try
            Dim arrRet As Integer = bList.Count
            If arrRet > 0 Then
                Dim arrMsg(arrRet - 1) As Byte
                For Each itmByte As Byte In bList
                    arrMsg(i) = itmByte
                    i += 1
                Next
                Dim rxArr() As Byte
                Select Case (m_protocol)
                    Case ProtocolTypes.ASCII
                        ' 58 is the colon that starts an ASCII frame.
                        If arrMsg(0) <> 58 Then  'String should start with a :
                            FireOutcome(ErrorCodes.ERR_NOCOLON, True)
                            Exit Sub
                        End If
                        ' The last two characters must be CR (13) followed by LF (10).
                        If Not arrMsg(arrRet - 1) = 10 Or Not arrMsg(arrRet - 2) = 13 Then
                            FireOutcome(ErrorCodes.ERR_NOCRLF, True)
                            Exit Sub
                        End If
                        ' The LRC covers the hex characters between the colon and the two LRC
                        ' characters, which sit just before CR LF.
                        CreateLRC(arrMsg, arrRet - 5, crcs, True)
                        If Not arrMsg(arrRet - 4) = Asc(crcs.Substring(0, 1)) Or Not arrMsg(arrRet - 3) = Asc(crcs.Substring(1, 1)) Then
                            FireOutcome(ErrorCodes.ERR_BADCHKSUM, True)
                            Exit Sub
                        End If
                        'strip header, footer, and LRC
                        ReDim rxArr((arrRet - 5) \ 2 - 1)
                        For i = 1 To UBound(arrMsg, 1) - 4 Step 2
                            rxArr(n) = CByte(Val("&H" & Chr(arrMsg(i)) & Chr(arrMsg(i + 1))))
                            n = n + 1
                        Next
                        ReDim arrMsg(UBound(rxArr, 1))
                        For i = 0 To UBound(rxArr, 1)
                            arrMsg(i) = rxArr(i)
                        Next
                    Case ProtocolTypes.RTU
                        ' The CRC is computed over everything except the final two bytes, which
                        ' must match it. Those two bytes stay in arrMsg.
                        CreateCRC(arrMsg, arrMsg.Length - 2, crc, True)
                        If Not arrMsg(UBound(arrMsg, 1) - 1) = crc(0) Or Not arrMsg(UBound(arrMsg, 1)) = crc(1) Then
                            FireOutcome(ErrorCodes.ERR_BADCHKSUM, True)
                            Exit Sub
                        End If
                    Case ProtocolTypes.ModTCPIP
                        ' Keeps the transaction id for the reply, then drops the six-byte header
                        ' so the unit id becomes byte 0.
                        m_Transaction1 = arrMsg(0)
                        m_Transaction2 = arrMsg(1)
                        ReDim rxArr(arrRet - 1 - 6)
                        For i = 0 To UBound(rxArr, 1)
                            rxArr(i) = arrMsg(i + 6)
                        Next
                        ReDim arrMsg(UBound(rxArr, 1))
                        For i = 0 To UBound(rxArr, 1)
                            arrMsg(i) = rxArr(i)
                        Next
                End Select
                m = 0
                Select Case m_protocol
                    Case ProtocolTypes.ASCII
                        rxm = UBound(arrMsg, 1)
                    Case ProtocolTypes.RTU
                        rxm = UBound(arrMsg, 1) - 2
                    Case ProtocolTypes.ModTCPIP
                        ' The MBAP header is already stripped, so m stays 0 here too.
                        rxm = UBound(arrMsg, 1)
                End Select

                ' For every protocol, arrMsg(m + 1) holds the function code. With bit 7 set the
                ' frame is an exception, reported as 1000 plus the exception code, and Busy stays
                ' set.
                If (arrMsg(m + 1) And 128) <> 0 Then
                    FireOutcome(ErrorCodes.ERR_EXCEPTION + arrMsg(m + 2), True)
                    Exit Sub
                End If

                ' A refusal raises result 109 and clears Busy; an accepted request has already
                ' raised its own outcome through SendSlaveReply.
                If ProcessRecievedMsg(pc, arrMsg) = True Then
                Else
                    FireOutcome(109)
                End If
            End If
        Catch ex As Exception
            ' Unexpected failures, such as a frame too short for the indexes read above, become
            ' ERR_SYSTEM.
            FireOutcome(ErrorCodes.ERR_SYSTEM)
        End Try
    End Sub
    ''' <summary>
    ''' Answers one request that HandleSlaveMsg has checked and unframed: arrMsg starts at the
    ''' station address. Reads and writes the station's tables and queues the reply through
    ''' SendSlaveReply. Returns False, with no reply queued, for a station that AddPLCAddr never
    ''' added, a function code it does not serve, or a demo slave past MAX_DEMO_CTR requests.
    ''' </summary>
    Private Function ProcessRecievedMsg(ByVal pc As ParCommClient, ByVal arrMsg() As Byte) As Boolean
        Dim objItem As MemAddrClass = Nothing
        Dim nIndex As Integer
        Dim nCount As Integer
        ' Offset of the first data byte in a multiple write, after the address, function code,
        ' start address, quantity and byte count.
        Dim nPos As Integer = 7
        Dim bOn As Boolean
        Dim i As Integer
        mPlcAddr = arrMsg(0)
        ' Scans every station; AddPLCAddr keeps addresses unique, so at most one matches.
        For Each objMem As MemAddrClass In SlaveMemList
            If objMem.PLCAddr = mPlcAddr Then objItem = objMem
        Next
        If objItem Is Nothing Then Return False
        ' Function code to operation and table; code 3 reads holding registers and code 4 reads
        ' input registers.
        Select Case arrMsg(1)
            Case 1 : m_PLCFunction = PLCFunctionTypes.READ : m_memType = MemTypes.OutputCoils_0
            Case 2 : m_PLCFunction = PLCFunctionTypes.READ : m_memType = MemTypes.InputCoils_1
            Case 3 : m_PLCFunction = PLCFunctionTypes.READ : m_memType = MemTypes.HoldingRegisters_4
            Case 4 : m_PLCFunction = PLCFunctionTypes.READ : m_memType = MemTypes.InputRegisters_3
            Case 5 : m_PLCFunction = PLCFunctionTypes.WRITE_SINGLE : m_memType = MemTypes.OutputCoils_0
            Case 6 : m_PLCFunction = PLCFunctionTypes.WRITE_SINGLE : m_memType = MemTypes.HoldingRegisters_4
            Case 8 : m_PLCFunction = PLCFunctionTypes.DIAGNOSTIC
            Case 15 : m_PLCFunction = PLCFunctionTypes.WRITE : m_memType = MemTypes.OutputCoils_0
            Case 16 : m_PLCFunction = PLCFunctionTypes.WRITE : m_memType = MemTypes.HoldingRegisters_4
            Case Else : Return False
        End Select
        ' Only requests for a known station and a supported function count toward the demo cap.
        If m_Demo = True Then
            If m_DemoCounter >= MAX_DEMO_CTR Then Return False
            m_DemoCounter += 1
        End If
        If m_PLCFunction = PLCFunctionTypes.DIAGNOSTIC Then
            ' Request bytes 2 to 5, the sub-function and its data, are staged for SendSlaveReply
            ' to echo.
            Array.Copy(arrMsg, 2, m_bufData, 0, 4)
            SendSlaveReply(pc, 0)
            Return True
        End If

        ' Big-endian start address from bytes 2 and 3, so 00 0A gives 10, then converted to a
        ' table index.
        m_startAddr = DecodeStartAddr(arrMsg(2) * 256 + arrMsg(3))
        ' Bytes 4 and 5 hold the quantity; for a single write they hold the value, and the count
        ' is set to 1 just below.
        m_dataLength = pConv.Signed16(arrMsg(4) * 256 + arrMsg(5))
        nIndex = m_startAddr
        ' A single write carries its value where the others carry the quantity.
        If m_PLCFunction = PLCFunctionTypes.WRITE_SINGLE Then
            m_dataLength = 1
            ' A single write's value starts at byte 4.
            nPos = 4
        End If
        nCount = m_dataLength
        If m_devType = DeviceTypes.Enron And m_memType = MemTypes.HoldingRegisters_4 Then
            ' An Enron single write always carries four value bytes, which SendSlaveReply echoes.
            If nPos = 4 Then Array.Copy(arrMsg, 4, m_bufData, 0, 4)
            ' Each Enron address holds a 32-bit value in two table slots, high word first; a read's
            ' reply counts the registers, two a value.
            If VerifyEnronDWAddress(nIndex) Then
                nIndex = ConvertEnronIndex(nIndex)
                ' Each Enron value uses two slots, so start 5001 with quantity 3 becomes index
                ' 5002 with 6 slots.
                nCount *= 2
                If m_PLCFunction = PLCFunctionTypes.READ Then m_dataLength = CShort(nCount)
            End If
        End If
        ' The last slot touched, nIndex + nCount - 1, must not pass RegCount. With RegCount 100,
        ' start 95 and quantity 10, the last slot is 104, so exception 2 is sent. True is
        ' returned, so no 109 follows.
        If nIndex < 0 Or nIndex + nCount - 1 > objItem.RegCount Then
            SendSlaveReply(pc, 2)
            Return True
        End If

        Select Case m_PLCFunction
            Case PLCFunctionTypes.READ
                If m_memType = MemTypes.OutputCoils_0 Or m_memType = MemTypes.InputCoils_1 Then
                    ' Coils are packed from bit 0 of the first byte.
                    mByteCount = CByte((nCount + 7) \ 8)
                    ' The array is freshly allocated and all zero, so only the bits set below are
                    ' on; 10 coils need 2 bytes.
                    ReDim mDataByte(mByteCount - 1)
                    For i = 0 To nCount - 1
                        If m_memType = MemTypes.OutputCoils_0 Then
                            ' Table bit nIndex + i goes to reply bit i, so for a read starting at
                            ' coil 10, table byte 1 bit 2 becomes reply byte 0 bit 0.
                            bOn = pConv.GetBit(objItem.MemType_0((nIndex + i) \ 8), (nIndex + i) Mod 8) = 1
                        Else
                            bOn = pConv.GetBit(objItem.MemType_1((nIndex + i) \ 8), (nIndex + i) Mod 8) = 1
                        End If
                        mDataByte(i \ 8) = pConv.SetBit(mDataByte(i \ 8), i Mod 8, bOn)
                    Next
                Else
                    ' Copies nCount consecutive registers from the requested table into the reply
                    ' values.
                    ReDim mData(nCount - 1)
                    For i = 0 To nCount - 1
                        If m_memType = MemTypes.InputRegisters_3 Then
                            mData(i) = objItem.MemType_3(nIndex + i)
                        Else
                            mData(i) = objItem.MemType_4(nIndex + i)
                        End If
                    Next
                End If
            Case Else
                ' A multiple write's byte count is at offset 6.
                If nPos = 7 Then mByteCount = arrMsg(6)
                ReDim mData(0)
                For i = 0 To nCount - 1
                    If m_memType = MemTypes.OutputCoils_0 Then
                        If nPos = 4 Then
                            bOn = arrMsg(4) = 255
                        Else
                            ' \ binds tighter than +, so coil i comes from request byte 7 + i \ 8,
                            ' bit i Mod 8.
                            bOn = pConv.GetBit(arrMsg(nPos + i \ 8), i Mod 8) = 1
                        End If
                        objItem.MemType_0((nIndex + i) \ 8) = pConv.SetBit(objItem.MemType_0((nIndex + i) \ 8), (nIndex + i) Mod 8, bOn)
                    Else
                        ' Each register takes two request bytes, at nPos + 2i, in the order
                        ' m_ReverseBytes selects: bytes 4 and 5 for a single write, bytes 7 and 8
                        ' onward for a multiple write.
                        objItem.MemType_4(nIndex + i) = pConv.GetArrShort(arrMsg, nPos + (2 * i), m_ReverseBytes)
                    End If
                Next
                ' A single write echoes the request's value: 255 turns a coil on.
                If m_memType = MemTypes.OutputCoils_0 Then
                    mData(0) = arrMsg(4)
                Else
                    ' Only single writes use this echo value; a multiple write echoes the start
                    ' address and quantity instead.
                    mData(0) = pConv.GetArrShort(arrMsg, 4, True)
                End If
        End Select
        SendSlaveReply(pc, 0)
        Return True
    End Function
    ''' <summary>
    ''' Enron 32-bit addresses are 5000 to 8999, inclusive.
    ''' </summary>
    Private Function VerifyEnronDWAddress(ByVal nStartAddr As Integer) As Boolean
        If nStartAddr >= 5000 And nStartAddr <= 8999 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Maps an Enron address to the first of its two slots: 5000 stays 5000, 5001 becomes 5002, and
    ''' 8999 becomes 12998, which still fits a Short.
    ''' </summary>
    Private Function ConvertEnronIndex(ByVal nStartAddr As Short) As Short
        Return CShort(5000 + ((nStartAddr - 5000) * 2))
    End Function
    ''' <summary>
    ''' Integer overload with the same mapping, used with the Integer indexes in the Info* readers
    ''' and in ProcessRecievedMsg.
    ''' </summary>
    Private Function ConvertEnronIndex(ByVal nStartAddr As Integer) As Integer
        Return 5000 + ((nStartAddr - 5000) * 2)
    End Function

    ''' <summary>
    ''' Reads the function code at nStart, as two hex characters for ASCII, and for an exception
    ''' code sets m_Expected to that protocol's exception-frame length. ASCII needs 11 characters
    ''' (colon, three bytes as hex, LRC, CR LF), RTU needs 5 bytes (three plus the CRC), and TCP
    ''' needs 9 (six header bytes plus three).
    ''' </summary>
    Private Sub CheckException(ByVal bList As ArrayList, ByVal nStart As Integer, ByVal nLen As Integer)
        Dim nException As Byte
        ' Is this the exception function code?
        Select Case (m_protocol)
            Case ProtocolTypes.ASCII
                nException = CByte(Val("&H" & Chr(CByte(bList(nStart))) & Chr(CByte(bList(nStart + 1)))))
            Case ProtocolTypes.RTU
                nException = CByte(bList(nStart))
            Case ProtocolTypes.ModTCPIP
                nException = CByte(bList(nStart))
        End Select

        If (nException And 128) <> 0 Then
            Select Case m_protocol
                Case ProtocolTypes.ASCII
                    m_Expected = 11
                Case ProtocolTypes.RTU
                    m_Expected = 5
                Case ProtocolTypes.ModTCPIP
                    m_Expected = 9
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Walks the whole queue of pc from its start and cuts it into frames. Each complete frame goes
    ''' to HandleSlaveMsg, and the bytes of complete frames are counted so the caller can remove
    ''' them. A trailing partial frame stays queued for the next receive. Any exception returns 0,
    ''' so nothing is removed.
    ''' </summary>
    Private Function CheckQueue(ByVal pc As ParCommClient) As Integer
        Dim b As Byte
        Dim nSize As Integer
        Dim nIndex As Integer
        Dim previousCount As Integer
        Dim nFuncCode As Integer
        Dim nByteCount As Integer
        Dim nRecSize As Integer
        Dim tStr As String = ""
        Dim bFrame As Boolean
        Dim hcode As String
        ' In response mode (m_MsgType 1) a byte equal to 10 ends the current frame.
        Dim startByte As Byte = 10
        Dim bList As New ArrayList()
        nRecSize = 0
        previousCount = 0
        Try
            nSize = pc.QueueCount()
            For nIndex = 0 To nSize - 1
                Select Case m_protocol
                    Case ProtocolTypes.ASCII
                        b = pc.QueueByteAtPos(nIndex)
                        bList.Add(b)
                        nRecSize = nRecSize + 1
                        Select Case m_MsgType
                            Case 0
                                ' Characters 4 and 5, after the colon and the two address
                                ' characters, hold the function code in hex.
                                If nRecSize = 4 Then
                                    hcode = Chr(b)
                                End If
                                If nRecSize = 5 Then
                                    nFuncCode = CInt("&H" & hcode & Chr(b))
                                End If
                                ' 17 characters is a fixed-size request: colon, 6 bytes as hex,
                                ' LRC, CR LF. An Enron single register write carries two more
                                ' bytes, giving 21.
                                If nRecSize >= 17 Then
                                    Select Case (nFuncCode)
                                        Case 1, 2, 3, 4
                                            m_Expected = 17
                                            bFrame = True
                                        Case 5
                                            m_Expected = 17
                                            bFrame = True
                                        Case 6
                                            If m_devType = DeviceTypes.Enron Then m_Expected = 21 Else m_Expected = 17
                                            bFrame = True
                                        Case 15, 16
                                            ' The byte count is at characters 13 and 14 of the
                                            ' frame. The frame needs 15 characters of header, two
                                            ' per data byte, then LRC and CR LF, so a count of 4
                                            ' expects 27.
                                            nByteCount = CInt("&H" & Chr(pc.QueueByteAtPos(previousCount + 13)) & Chr(pc.QueueByteAtPos(previousCount + 14)))
                                            If nByteCount = 0 Then nByteCount = 256
                                            m_Expected = 15 + (nByteCount * 2) + 4
                                            bFrame = True
                                        Case 8
                                            m_Expected = 17
                                            bFrame = True
                                        Case Else
                                            ' An unsupported function raises ERR_FUNCTION, which
                                            ' clears Busy. The communication buffer and queue are
                                            ' purged, and framing restarts on the next byte.
                                            FireOutcome(ErrorCodes.ERR_FUNCTION)
                                            pc.PurgeCommBuf()
                                            pc.QueueClearAll()
                                            bList.Clear()
                                            nRecSize = 0
                                    End Select
                                End If
                                If bFrame = True And nRecSize >= m_Expected Then
                                    HandleSlaveMsg(pc, bList)
                                    bList.Clear()
                                    previousCount = previousCount + nRecSize
                                    nRecSize = 0
                                End If
                            Case 1
                        End Select

                    Case ProtocolTypes.RTU
                        b = pc.QueueByteAtPos(nIndex)
                        bList.Add(b)
                        nRecSize = nRecSize + 1
                        Select Case m_MsgType
                            Case 0 ' Normal
                                ' Byte 2 of an RTU frame is the function code.
                                If nRecSize = 2 Then
                                    nFuncCode = b
                                End If
                                If nRecSize >= 8 Then 'Make sure we have at least enough characters to determine the expected value
                                    Select Case (nFuncCode)
                                        Case 1, 2, 3, 4
                                            m_Expected = 8
                                            bFrame = True
                                        Case 5
                                            m_Expected = 8
                                            bFrame = True
                                        Case 6
                                            ' A fixed RTU request is 8 bytes: address, function,
                                            ' four bytes, and the CRC. An Enron single register
                                            ' write adds two value bytes, giving 10.
                                            If m_devType = DeviceTypes.Enron Then m_Expected = 10 Else m_Expected = 8
                                            bFrame = True
                                        Case 15, 16
                                            ' The byte count for function codes 15 and 16 is the
                                            ' seventh byte of the request, counted from where this
                                            ' frame starts in the queue. A count of 0 is taken as
                                            ' 256. The frame is 7 header bytes plus the data plus 2
                                            ' CRC bytes, so 4 data bytes give 13.
                                            nByteCount = pc.QueueByteAtPos(previousCount + 6)
                                            If nByteCount = 0 Then nByteCount = 256
                                            m_Expected = 7 + nByteCount + 2
                                            bFrame = True
                                        Case 8
                                            m_Expected = 8
                                            bFrame = True
                                        Case Else
                                            FireOutcome(ErrorCodes.ERR_FUNCTION)
                                            pc.PurgeCommBuf()
                                            pc.QueueClearAll()
                                            bList.Clear()
                                            nRecSize = 0
                                    End Select
                                End If

                                If bFrame = True And nRecSize >= m_Expected Then
                                    HandleSlaveMsg(pc, bList)
                                    bList.Clear()
                                    previousCount = previousCount + nRecSize
                                    nRecSize = 0
                                End If
                            Case 1 ' Response
                                If b = startByte Then
                                    HandleSlaveMsg(pc, bList)
                                    bList.Clear()
                                    previousCount = previousCount + nRecSize
                                    nRecSize = 0
                                End If
                        End Select
                    Case ProtocolTypes.ModTCPIP
                        b = pc.QueueByteAtPos(nIndex)
                        bList.Add(b)
                        nRecSize = nRecSize + 1
                        Select Case m_MsgType
                            Case 0 ' Normal
                                If nRecSize = 7 Then
                                    nFuncCode = b
                                End If
                                ' TCP header bytes 4 and 5 give the number of bytes after the
                                ' header, so the frame length is 6 plus that: 12 for a length
                                ' field of 6.
                                If nRecSize >= 6 Then 'Make sure we have at least enough characters to determine the expected value
                                    nByteCount = pc.QueueByteAtPos(previousCount + 4) * 256 + pc.QueueByteAtPos(previousCount + 5)
                                    m_Expected = 6 + nByteCount
                                    bFrame = True
                                End If

                                If bFrame = True And nRecSize >= m_Expected Then
                                    HandleSlaveMsg(pc, bList)
                                    bList.Clear()
                                    previousCount = previousCount + nRecSize
                                    nRecSize = 0
                                End If
                            Case 1 ' Response
                                If b = startByte Then
                                    HandleSlaveMsg(pc, bList)
                                    bList.Clear()
                                    previousCount = previousCount + nRecSize
                                    nRecSize = 0
                                End If
                        End Select
                End Select
            Next
            ' Bytes in complete frames only, which the caller removes from the queue.
            Return previousCount
        Catch
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Maps a link result from the serial client to an ErrorCodes value and reports it. An unlisted
    ''' error leaves nCode at the enum's zero value. A failure during Open ends in Close through
    ''' FireOutcome.
    ''' </summary>
    Private Sub psClient_CommResult(ByVal pc As ParCommClient, ByVal nError As ParCommClient.CommError) Handles psClient.CommResult
        Dim nCode As ErrorCodes
        Select Case nError
            Case ParCommClient.CommError.COMMERR_SUCCESS
                nCode = ErrorCodes.ERR_SUCCESS
            Case ParCommClient.CommError.COMMERR_CTSTIMEOUT
                nCode = ErrorCodes.ERR_CTSTIMEOUT
            Case ParCommClient.CommError.COMMERR_NOCONNECT
                nCode = ErrorCodes.ERR_CONNCLOSED
            Case ParCommClient.CommError.COMMERR_TIMEOUT
                nCode = ErrorCodes.ERR_TIMEOUT
            Case ParCommClient.CommError.COMMERR_WRITEFAIL
                nCode = ErrorCodes.ERR_WRITEFAIL
        End Select
        FireOutcome(CType(nCode, Integer))
    End Sub

    ''' <summary>
    ''' Serial receive path: optional hex dump, then framing and handling through CheckQueue. Only
    ''' when at least one complete frame was consumed are those bytes removed and Busy cleared.
    ''' </summary>
    Private Sub psClient_MsgRecieved(ByVal pc As ParCommClient, ByVal inBuf() As Byte) Handles psClient.MsgRecieved
        Dim nIndex As Integer
        Dim nCount As Integer
        Dim tStr As String = ""
        If m_ShowMsg = True Then
            For nIndex = 0 To UBound(inBuf, 1)
                tStr += Hex(inBuf(nIndex)).PadLeft(2, "0"c)
            Next
            RaiseEvent RXComplete(tStr)
        End If
        nCount = CheckQueue(pc)
        If nCount > 0 Then
            ' Only bytes from complete frames are removed.
            pc.QueueRemoveBytes(nCount)
            m_Busy = False
        End If
    End Sub

    ''' <summary>
    ''' Cuts a value to the given number of decimals with Math.Floor, so 3.14159 with 2 gives 3.14,
    ''' while -1.234 with 1 gives -1.3, because floor rounds toward minus infinity.
    ''' </summary>
    Public Function TruncateFloat(ByVal inputValue As Double, ByVal placesAfter As Integer) As Double
        Dim factor As Double = 10 ^ placesAfter
        TruncateFloat = inputValue * factor
        TruncateFloat = Math.Floor(TruncateFloat)
        TruncateFloat = TruncateFloat / factor
    End Function
    ''' <summary>
    ''' Binds a TcpListener to LocalIPAddr and IPPort, stopping any previous listener first. An
    ''' invalid address throws from IPAddress.Parse before anything changes. Setting
    ''' psClient.Connected makes Connected report True while listening.
    ''' </summary>
    Public Sub StartServer()
        Dim localEndPoint As System.Net.IPEndPoint
        Dim ipAdd As System.Net.IPAddress = System.Net.IPAddress.Parse(m_LocalIPAddr)

        localEndPoint = New System.Net.IPEndPoint(ipAdd, m_IPPort)
        If m_Listener IsNot Nothing Then m_Listener.Stop()
        m_Listener = New TcpListener(localEndPoint)
        ' The timer starts only once the listener does, so a failed Start leaves it off.
        m_Listener.Start()
        m_tmrListen.Enabled = True
        psClient.Connected = True
    End Sub
    ''' <summary>
    ''' Disables the accept timer before the listener is set to Nothing, so Tick never runs without
    ''' a listener. Stops every client thread, ignoring failures, then empties the client list.
    ''' </summary>
    Public Sub CloseServer()
        m_tmrListen.Enabled = False
        If m_Listener IsNot Nothing Then m_Listener.Stop()
        m_Listener = Nothing
        For Each itmClt As ParCommClient In m_ArrClients
            Try
                itmClt.StopThread()
            Catch ex As Exception
            End Try
            itmClt = Nothing
        Next
        m_ArrClients.Clear()
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Receive path for each accepted TCP client, attached in m_tmrListen_Tick. It works like
    ''' psClient_MsgRecieved but consumes frames from the queue of that client.
    ''' </summary>
    Private Sub Clients_MsgRecieved(ByVal pc As ParCommClient, ByVal inBuf() As Byte)
        Dim nIndex As Integer
        Dim nCount As Integer
        Dim tStr As String = ""
        If m_ShowMsg = True Then
            For nIndex = 0 To UBound(inBuf, 1)
                tStr += Hex(inBuf(nIndex)).PadLeft(2, "0"c)
            Next
            RaiseEvent RXComplete(tStr)
        End If
        nCount = CheckQueue(pc)
        If nCount > 0 Then
            pc.QueueRemoveBytes(nCount)
            m_Busy = False
        End If
    End Sub
    Private Sub Clients_CommEvent(ByVal pc As ParCommClient, ByVal strMsg As String) Handles psClient.CommEvent

    End Sub
    Private Sub Clients_CommResult(ByVal pc As ParCommClient, ByVal nError As ParCommClient.CommError)

    End Sub
    ''' <summary>
    ''' Each tick first drops clients that have disconnected, then accepts at most one pending
    ''' connection if fewer than m_MaxConnections are open. It relies on m_Listener being set, which
    ''' StartServer and CloseServer ensure by how they switch the timer.
    ''' </summary>
    Private Sub m_tmrListen_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tmrListen.Tick
        ' Create new client
        Dim bRemove As Boolean = False
        Dim bFound As Boolean = False
        Dim nIndex As Integer = 0
        Dim nCount As Integer = m_ArrClients.Count
        If nCount > 0 Then
            ' Iterates a copy, so removing items from m_ArrClients does not break the enumeration.
            For Each itmClt As ParCommClient In m_ArrClients.ToArray()
                bRemove = False
                If itmClt.Connected = False Then bRemove = True
                If bRemove = True Then
                    itmClt.StopThread()
                    m_ArrClients.Remove(itmClt)
                    itmClt = Nothing
                    bFound = True
                End If
            Next
        End If

        ' Pending only checks for a waiting connection; accepting happens further down.
        If m_Listener.Pending() = False Then
            Exit Sub
        End If

        ' Keeps the timer from firing again while the new connection is set up; every exit path
        ' below enables it again.
        m_tmrListen.Enabled = False
        If m_ArrClients.Count >= m_MaxConnections Then   'We have reached the maximum number of connections
            m_tmrListen.Enabled = True
            Exit Sub
        End If
        ' Each new client takes the current DeadTime and TimeOut, starts unverified, and is added
        ' to the list before it is accepted.
        Dim pcl As New ParCommClient

        m_ArrClients.Add(pcl)
        pcl.CommType = ComTypes.TCP
        pcl.DeadTime = m_DeadTime
        pcl.Timeout = m_TimeOut
        pcl.ClientVerified = False
        ' Handlers are attached before AcceptConnection starts the client's thread, so a request
        ' that arrives with the connection is not read before anything handles it.
        AddHandler pcl.MsgRecieved, AddressOf Clients_MsgRecieved
        AddHandler pcl.CommEvent, AddressOf Clients_CommEvent
        pcl.AcceptConnection(m_Listener)
        m_tmrListen.Enabled = True

    End Sub

    ''' <summary>
    ''' Fixed-capacity byte queue with two cursors into one array. Reads are relative to m_posLower,
    ''' RemoveBytes advances it, and the space it passes is reused only after ClearAll resets both
    ''' cursors. Bytes added past capacity are dropped silently, because the exception is swallowed.
    ''' </summary>
    Protected Class ParByteQueue
        Private m_buf() As Byte
        Private m_posLower As Integer
        Private m_posUpper As Integer
        Private m_MaxSize As Integer
        Public Sub New(ByVal nSize As Integer)
            m_MaxSize = nSize
            ReDim m_buf(m_MaxSize - 1)
        End Sub
        Default Public ReadOnly Property ByteAtPos(ByVal Index As Integer) As Byte
            Get
                Try
                    ' An index past the array returns 0, because the exception is swallowed.
                    Return m_buf(m_posLower + Index)
                Catch
                End Try
            End Get
        End Property
        Public Function Count() As Integer
            Count = m_posUpper - m_posLower
        End Function

        Public Sub AddBytes(ByVal buf() As Byte)
            Dim Index As Integer
            ' We will simply add the specified number of bytes to the end of the queue

            Try
                For Index = 0 To UBound(buf, 1)
                    m_buf(m_posUpper) = buf(Index)
                    m_posUpper += 1
                Next
            Catch
            End Try
        End Sub

        Public Sub ClearAll()
            m_posLower = 0
            m_posUpper = 0
        End Sub

        Public Sub RemoveBytes(ByVal Count As Integer)
            m_posLower += Count
            ' Removing more bytes than are queued empties the queue, and Count never goes
            ' negative.
            If (m_posLower > m_posUpper) Then m_posLower = m_posUpper
        End Sub
    End Class
End Class
