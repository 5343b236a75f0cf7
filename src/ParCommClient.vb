' Runs a communications link on its own thread, over a serial port, an outgoing TCP connection, or
' a socket already accepted from a TcpListener. StartThread or AcceptConnection starts
' StartClient, which opens the link on its first pass and then polls about every 10 ms. Each pass
' sends at most one buffer queued by QueueWrite and reads whatever bytes are available. Received
' bytes are appended to a shared fixed-size byte queue guarded by SyncLock on pQueue, and
' MsgRecieved is raised with a copy of them. Callers read and consume that queue through the
' Queue* methods, and StopThread ends the loop and closes the link.
Option Strict On
Imports System.Net
Imports System.Collections
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO.Ports

''' <summary>
''' The link a ParCommClient drives: Telnet connects out to IPAddr, Serial opens the serial port,
''' and TCP is a socket that AcceptConnection already holds.
''' </summary>
Friend Enum ComTypes
    Telnet = 0
    Serial = 1
    TCP = 2
End Enum

Friend Class ParCommClient

    ''' <summary>
    ''' Reported through CommResult. SUCCESS and NOCONNECT come from opening the link; the other
    ''' three are mapped from the WRITE_ERR_* codes returned by the serial write.
    ''' </summary>
    Enum CommError
        COMMERR_SUCCESS = 0
        COMMERR_NOCONNECT
        COMMERR_TIMEOUT
        COMMERR_CTSTIMEOUT
        COMMERR_WRITEFAIL
    End Enum


    ''' <summary>
    ''' The polling loop checks this flag once per pass, so clearing it stops the loop within about
    ''' one 10 ms sleep.
    ''' </summary>
    Private m_Running As Boolean = False
    Private ActiveThread As Thread = Nothing
    Private ActiveThreadsState As Integer
    Private m_tcpClient As TcpClient
    Private m_pSerial As ParSerial
    ''' <summary>
    ''' Holds Byte() buffers awaiting transmission, in FIFO order. It is locked on itself because
    ''' QueueWrite runs on the caller's thread while GetNextWrite runs on the polling thread.
    ''' </summary>
    Private m_arrWrites As New Queue
    Private WithEvents m_tmrRead As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Measures the gap between successive receipts. A gap longer than Timeout clears the queue, so
    ''' an old partial response is not joined to a new one.
    ''' </summary>
    Private m_msecTmr As New ParMsecTimer ' used to clear between responses
    Public IPPort As Integer
    Public IPAddr As String
    Public LocalIPAddr As String
    ''' <summary>
    ''' Treated as milliseconds, both for the receive-gap check and as the serial write timeout.
    ''' </summary>
    Public Timeout As Integer
    Public Connected As Boolean
    ''' <summary>
    ''' Measured in seconds by CheckDeadTime; 0 turns the idle check off.
    ''' </summary>
    Public DeadTime As Integer = 0
    ''' <summary>
    ''' Compared against CInt(ComTypes.*) values, so it must hold 0, 1 or 2; any other value makes
    ''' the open, read and write steps do nothing.
    ''' </summary>
    Public CommType As Integer = ComTypes.Serial
    Public SerialPort As Integer = 1
    Public BaudRate As Integer = 19200
    Public Databits As Integer = 8
    Public StopBits As Integer = 0
    Public Parity As Integer = 0
    Public RTSMode As Integer = 1   ' RTS Low is default
    Public DTRMode As Integer = 1   ' DTR Low is default
    Public CTSOutFlow As Integer = 0
    Public DSROutFlow As Integer = 0
    Public XonXoff As Integer = 0
    Public LineControl As Boolean = False
    Public CTSEnable As Boolean = False
    Public CTSDelay As Integer = 0
    Public RTSOffDelay As Integer = 0
    Public RTSOnDelay As Integer = 0
    Public ClientVerified As Boolean = False

    Private Const BUFF_LENGTH As Integer = 4000

    Private pQueue As New ParByteQueue(BUFF_LENGTH)
    Public Event MsgRecieved(ByVal pc As ParCommClient, ByVal buf() As Byte)
    Public Event CommEvent(ByVal pc As ParCommClient, ByVal strMsg As String)
    Public Event CommResult(ByVal pc As ParCommClient, ByVal nError As CommError)

    ''' <summary>
    ''' Unlike QueueClearAll, this takes no lock. It also requires the serial link to be open,
    ''' because it calls m_pSerial directly.
    ''' </summary>
    Public Sub PurgeCommBuf()
        m_pSerial.ClearInputBuffer()
        pQueue.ClearAll()
    End Sub

    Public Sub QueueClearAll()
        SyncLock pQueue
            pQueue.ClearAll()
        End SyncLock
    End Sub

    Public Sub QueueRemoveBytes(ByVal nCount As Integer)
        SyncLock pQueue
            pQueue.RemoveBytes(nCount)
        End SyncLock
    End Sub

    Public Function QueueCount() As Integer
        SyncLock pQueue
            Return pQueue.Count()
        End SyncLock
    End Function

    Public Function QueueByteAtPos(ByVal Index As Integer) As Byte
        SyncLock pQueue
            Return pQueue.ByteAtPos(Index)
        End SyncLock
    End Function


    ''' <summary>
    ''' Received bytes always occupy m_buf from m_posLower up to but not including m_posUpper.
    ''' Because RemoveBytes and ClearAll reset m_posLower to 0, and AddBytes never moves it, the
    ''' data always starts at index 0 between calls.
    ''' </summary>
    Protected Class ParByteQueue

        ' A queue over a fixed array; RemoveBytes moves what is left back to the start.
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
                    ' An index that falls outside the array raises an exception, which is
                    ' swallowed, so the property then returns 0.
                    Return m_buf(m_posLower + Index)
                Catch
                End Try
            End Get
        End Property

        Public Function Count() As Integer
            Return m_posUpper - m_posLower
        End Function

        ''' <summary>
        ''' If the bytes would run past the end of the array, the write throws and the remaining
        ''' bytes are dropped. m_posUpper only advances after a byte is stored, so it stays equal to
        ''' the number of bytes actually kept.
        ''' </summary>
        Public Sub AddBytes(ByVal buf() As Byte)
            Try
                Dim i As Integer

                For i = 0 To UBound(buf)
                    m_buf(m_posUpper) = buf(i)
                    m_posUpper += 1
                Next
            Catch
            End Try
        End Sub

        Public Sub ClearAll()
            m_posLower = 0
            m_posUpper = 0
        End Sub

        ''' <summary>
        ''' Drops nCount bytes from the front and shifts the rest down. For example, with 10 bytes
        ''' held, removing 4 moves bytes 4..9 to positions 0..5 and leaves m_posUpper at 6. Removing
        ''' 15 clamps to everything held, so N is 0 and the queue is reset.
        ''' </summary>
        Public Sub RemoveBytes(ByVal nCount As Integer)

            m_posLower += nCount
            If m_posLower > m_posUpper Then
                m_posLower = m_posUpper
            End If

            Dim N As Integer
            N = Me.Count()
            If N < 1 Then
                ClearAll()
            Else
                Dim i As Integer
                For i = 0 To N - 1
                    m_buf(i) = m_buf(m_posLower + i)
                Next
                m_posLower = 0
                m_posUpper = N
            End If
        End Sub

    End Class

    Protected Class ParTCPClient
        Inherits TcpClient
        Public Sub New(ByVal ipEP As IPEndPoint)
            MyBase.New(ipEP)
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    Protected Class ParMsecTimer
        ''' <summary>
        ''' Starts at 0, so the first StopElapsed returns the full tick count.
        ''' </summary>
        Private m_Start As Integer

        Public Enabled As Boolean
        Public Initialized As Boolean

        Public Sub StartElapsed()
            m_Start = Environment.TickCount
        End Sub

        ''' <summary>
        ''' Returns the milliseconds since the last StartElapsed, using Environment.TickCount. If
        ''' the subtraction raises an exception, it returns -1 instead.
        ''' </summary>
        Public Function StopElapsed() As Integer
            Try
                Return Environment.TickCount - m_Start
            Catch
                Return -1
            End Try
        End Function

    End Class


    Public Sub New()
    End Sub

    Public Sub StopThread()
        CloseAllThreads()
    End Sub

    Public Sub QueueWrite(ByVal bufIn() As Byte)
        SyncLock m_arrWrites
            m_arrWrites.Enqueue(bufIn)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns 0 whenever the link is not serial or the serial port has not been opened yet.
    ''' </summary>
    Public Function SerialLineStatus() As Integer
        ' uses serial driver
        ' returns the status of RLSD, RI, CTS, DSR and returns thier
        ' status. otherwise returns 0

        If (CommType = CInt(ComTypes.Serial)) Then
            If Not IsNothing(m_pSerial) Then
                Return m_pSerial.CheckLineStatus()
            End If
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Each call creates a new thread running StartClient; the previous thread is neither stopped
    ''' nor joined.
    ''' </summary>
    Public Sub StartThread()
        Dim start As ThreadStart = AddressOf StartClient
        ActiveThread = New Thread(start)

        ActiveThread.Start()
    End Sub

    Protected Sub StartClient()
        Dim bWaiting As Boolean = False
        Dim bOpen As Boolean = False
        Dim datLast As DateTime
        ' A 101-element array, so a single read returns at most 101 bytes.
        Dim bufInput(100) As Byte
        Dim nStat As Integer
        Dim nTime As Integer

        Dim ct As Thread
        ' client app creates client an calls server. once connected,
        ' loop forever until m_Running is set to false.
        ' pass through to the server call.  Server thread can wait in its code because it
        ' has its own thread, but this needs to let this thread continue to process client
        ' child threads

        ct = Thread.CurrentThread
        m_Running = True
        While m_Running
            Try
                ' Runs before the open attempt and may mark the link disconnected. The
                ' last-activity time it uses is refreshed on a successful open and on every read
                ' that returns data.
                CheckDeadTime(datLast)
                If Connected = False Then
                    ' connect using the new client object
                    If (bWaiting = False) Then
                        nStat = OpenComm()
                        If nStat = 0 Then
                            datLast = Now()
                            Connected = True
                            RaiseEvent CommResult(Me, CommError.COMMERR_SUCCESS)
                        Else
                            Connected = False
                            RaiseEvent CommResult(Me, CommError.COMMERR_NOCONNECT)
                        End If
                    End If
                End If
            Catch ex As Exception
                RaiseEvent CommResult(Me, CommError.COMMERR_NOCONNECT)

                Connected = False
            End Try
            bWaiting = True

            Try
                If Connected Then
                    ' First write commands
                    Select Case WriteToComm()
                        Case ParSerial.WRITE_ERR_TIMEOUT
                            RaiseEvent CommResult(Me, CommError.COMMERR_TIMEOUT)
                        Case ParSerial.WRITE_ERR_CTSTIMEOUT
                            RaiseEvent CommResult(Me, CommError.COMMERR_CTSTIMEOUT)
                        Case ParSerial.WRITE_ERR_PORTCLOSED
                            RaiseEvent CommResult(Me, CommError.COMMERR_WRITEFAIL)


                    End Select

                    nStat = ReadComm(bufInput)
                    If nStat > 0 Then
                        datLast = Now()
                        ' Copies just the nStat bytes received, so both the queue and the event
                        ' get an array of exactly that length.
                        Dim buf(nStat - 1) As Byte
                        System.Array.Copy(bufInput, 0, buf, 0, nStat)


                        ' copy recieved data to queue
                        nTime = m_msecTmr.StopElapsed()
                        ' For example, with Timeout 500, bytes that arrive 600 ms after the
                        ' previous batch first discard everything still queued. A negative result
                        ' from the timer never triggers the clear.
                        If nTime > Timeout Then
                            QueueClearAll()
                        End If

                        m_msecTmr.StartElapsed()

                        SyncLock pQueue
                            pQueue.AddBytes(buf)
                        End SyncLock

                        ' Raised on the polling thread, after the bytes are already in the queue,
                        ' so handlers can inspect them through QueueCount and QueueByteAtPos.
                        RaiseEvent MsgRecieved(Me, buf)
                    End If
                End If
            Catch
                Connected = False
            End Try
            Thread.Sleep(10)

        End While

    End Sub

    Private Function ReadComm(ByVal buf() As Byte) As Integer
        Dim nRead As Integer = 0
        Try
            Select Case CommType
                Case CInt(ComTypes.Telnet)
                    If (Not IsNothing(m_tcpClient)) Then
                        ' check for data 
                        If (m_tcpClient.GetStream.DataAvailable) Then
                            nRead = m_tcpClient.GetStream.Read(buf, 0, buf.Length)
                        End If
                    End If

                Case CInt(ComTypes.Serial)  ' serial Client
                    If (Not IsNothing(m_pSerial)) Then
                        ' Any exception from either link is swallowed here and reported as 0 bytes
                        ' read.
                        nRead = m_pSerial.ReadCommBlock(buf, buf.Length)
                    End If


                Case CInt(ComTypes.TCP)
                    If Not m_tcpClient Is Nothing Then
                        ' check for data 
                        If m_tcpClient.GetStream.DataAvailable Then
                            nRead = m_tcpClient.GetStream.Read(buf, 0, buf.Length)
                        ElseIf m_tcpClient.Client.Poll(0, SelectMode.SelectRead) AndAlso m_tcpClient.Client.Available = 0 Then
                            ' Readable with no data: the master has closed the connection.
                            Connected = False
                        End If
                    End If

            End Select
            Return nRead

        Catch
            Return 0
        End Try

    End Function

    Private Function WriteToComm() As Integer
        Dim bufNext() As Byte
        If (GetNextWrite(bufNext) = True) Then
            Select Case CommType

                ' A buffer that fails to send throws out of this function; StartClient catches
                ' that and marks the link disconnected. The buffer has already been dequeued and
                ' is lost.
                Case CInt(ComTypes.Telnet)
                    m_tcpClient.GetStream.Write(bufNext, 0, bufNext.Length)
                    Return 0


                Case CInt(ComTypes.Serial)  ' serial Client
                    WriteToComm = m_pSerial.WriteCommBlock(bufNext, Timeout)
                    ' Keeps the public CTSDelay in step with the value the serial driver reports
                    ' after each write.
                    CTSDelay = m_pSerial.CTSDelay

                Case CInt(ComTypes.TCP)
                    m_tcpClient.GetStream.Write(bufNext, 0, bufNext.Length)
                    Return 0

            End Select
        End If
    End Function

    Private Function OpenComm() As Integer
        'open the specified comm port, evoke passed parameters
        Dim ipThis As IPEndPoint
        Dim ipLocal As IPAddress


        Try
            Select Case CommType

                Case CInt(ComTypes.Serial) ' Serial Client
                    ' CloseComm releases any earlier link and clears both link references before a
                    ' new one is created.
                    CloseComm()
                    m_pSerial = New ParSerial
                    If m_pSerial.Open(SerialPort, _
                        BaudRate, _
                        Databits, _
                        Parity, _
                        StopBits, _
                        LineControl, _
                        CTSEnable, _
                        CTSOutFlow, _
                        DSROutFlow, _
                        RTSOnDelay, _
                        RTSOffDelay, _
                        RTSMode, _
                        DTRMode) = False Then
                        Return -1
                    End If

                Case CInt(ComTypes.Telnet) ' Client
                    CloseComm()
                    If LocalIPAddr = "" Then
                        m_tcpClient = New ParTCPClient
                    Else
                        ipLocal = IPAddress.Parse(LocalIPAddr)
                        ipThis = New IPEndPoint(ipLocal, IPPort)
                        m_tcpClient = New ParTCPClient(ipThis)
                    End If

                    m_tcpClient.Connect(IPAddr, IPPort)

                ' Nothing is opened here; the socket stored by AcceptConnection is left in place.
                Case CInt(ComTypes.TCP) ' AcceptConnection has already opened the socket.
            End Select
        Catch
            ' Any exception makes the return value non-zero, which StartClient reports as
            ' COMMERR_NOCONNECT.
            Return Err.Number
        End Try
        Return 0
    End Function

    Private Sub CloseComm()
        Try
            Select Case CommType
                Case CInt(ComTypes.Telnet), CInt(ComTypes.TCP)
                    If Not IsNothing(m_tcpClient) Then
                        m_tcpClient.Close()
                    End If
                Case CInt(ComTypes.Serial)
                    If Not IsNothing(m_pSerial) Then
                        m_pSerial.Close()
                    End If
            End Select
        Catch
        End Try

        ' Clears both references whatever CommType is, so only the link type being closed is
        ' actually shut down first.
        m_tcpClient = Nothing
        m_pSerial = Nothing

        Connected = False
    End Sub

    ''' <summary>
    ''' Does not close the link; it only sets Connected to False. For example, with DeadTime 30 and
    ''' the last data 31 seconds ago, the next pass stops reading and writing.
    ''' </summary>
    Private Function CheckDeadTime(ByVal datLast As DateTime) As Boolean
        Dim datNow As DateTime
        Dim tsDead As System.TimeSpan

        datNow = Now
        tsDead = datNow.Subtract(datLast)

        If (Connected = True And DeadTime > 0 And tsDead.TotalSeconds > DeadTime) Then
            ' close comm
            Connected = False
        End If

    End Function

    ''' <summary>
    ''' Sets bufOut and returns True only when a buffer was dequeued; otherwise bufOut is left
    ''' unchanged.
    ''' </summary>
    Private Function GetNextWrite(ByRef bufOut() As Byte) As Boolean
        Try
            SyncLock m_arrWrites
                If (m_arrWrites.Count > 0) Then
                    bufOut = CType(m_arrWrites.Dequeue(), Byte())
                    Return True
                End If
            End SyncLock
        Catch
            Return False
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Does not wait for the polling thread; that thread leaves its loop on its next check of
    ''' m_Running.
    ''' </summary>
    Private Sub CloseAllThreads()

        Try
            m_Running = False
            CloseComm()
        Catch
        Finally
            ActiveThread = Nothing

            m_tcpClient = Nothing
            m_pSerial = Nothing
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Blocks until a peer connects. CommType should be ComTypes.TCP so that OpenComm keeps the
    ''' accepted socket. If the accept throws, the exception is swallowed and no thread is started.
    ''' </summary>
    Public Sub AcceptConnection(ByVal tl As TcpListener)
        Try
            m_tcpClient = tl.AcceptTcpClient
            StartThread()
            Connected = True
        Catch
        End Try

    End Sub
End Class
