Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports ParDraneNex
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A Modbus master on the far side of a DraneNex slave that has station 1 with a table of 100.
''' The slave's listen timer only ticks while messages are pumped, so the master pumps them while
''' it waits.
''' </summary>
Friend MustInherit Class Master
    Implements IDisposable
    Public ReadOnly Slave As New DraneNex()
    Public ReadOnly Outcomes As New List(Of Integer)
    Private ReadOnly m_received As New List(Of Byte)

    Protected Sub New()
        Slave.AddPLCAddr(1, 100)
        AddHandler Slave.Outcome, Sub(nResult)
                                      SyncLock Outcomes
                                          Outcomes.Add(nResult)
                                      End SyncLock
                                  End Sub
    End Sub

    ''' <summary>Pumps messages until the condition holds or the time is up.</summary>
    Public Shared Function PumpUntil(ByVal condition As Func(Of Boolean), ByVal nMsec As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(2)
        Loop While sw.ElapsedMilliseconds < nMsec
        Return False
    End Function

    ''' <summary>Reads the line on a thread of its own into the received bytes.</summary>
    Protected Sub StartReading(ByVal line As Stream)
        Dim reader As New Thread(Sub()
                                     Dim buf(255) As Byte
                                     Try
                                         Do
                                             Dim n As Integer = line.Read(buf, 0, buf.Length)
                                             If n <= 0 Then Exit Do
                                             SyncLock m_received
                                                 m_received.AddRange(buf.Take(n))
                                             End SyncLock
                                         Loop
                                     Catch
                                     End Try
                                 End Sub)
        reader.IsBackground = True
        reader.Start()
    End Sub

    ''' <summary>
    ''' Waits until the received bytes make a whole reply, as bComplete judges them, or until the
    ''' line has been quiet for 100 ms after the first byte; takes everything received.
    ''' </summary>
    Protected Function Take(ByVal bComplete As Func(Of Byte(), Boolean)) As Byte()
        Dim nLast As Integer = 0
        PumpUntil(Function() Received().Length > 0, 2000)
        Do While Received().Length > nLast And Not bComplete(Received())
            nLast = Received().Length
            PumpUntil(Function() False, 100)
        Loop
        SyncLock m_received
            Dim buf As Byte() = m_received.ToArray()
            m_received.Clear()
            Return buf
        End SyncLock
    End Function

    Private Function Received() As Byte()
        SyncLock m_received
            Return m_received.ToArray()
        End SyncLock
    End Function

    ''' <summary>The last outcome the slave raised, waiting a little for one; -1 if none.</summary>
    Public Function LastOutcome() As Integer
        PumpUntil(Function() Outcomes.Count > 0, 1000)
        SyncLock Outcomes
            Return If(Outcomes.Count = 0, -1, Outcomes(Outcomes.Count - 1))
        End SyncLock
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Slave.Close()
    End Sub
End Class

''' <summary>Talks Modbus TCP to a slave started with StartServer on 127.0.0.1.</summary>
Friend Class TcpMaster
    Inherits Master
    Private m_client As TcpClient
    Private m_transaction As Integer = &H1230

    Public Sub New(Optional ByVal setUp As Action(Of DraneNex) = Nothing)
        Slave.IPPort = FreePort()
        Slave.LocalIPAddr = "127.0.0.1"
        Slave.Protocol = ProtocolTypes.ModTCPIP
        If setUp IsNot Nothing Then setUp(Slave)
        Slave.StartServer()
        m_client = New TcpClient("127.0.0.1", Slave.IPPort)
        StartReading(m_client.GetStream())
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Sends the station address and PDU in an MBAP frame and returns the reply after its MBAP
    ''' header, or Nothing when no reply comes.
    ''' </summary>
    Public Function Ask(ByVal ParamArray adu() As Byte) As Byte()
        m_transaction += 1
        Dim frame(adu.Length + 5) As Byte
        frame(0) = CByte(m_transaction >> 8)
        frame(1) = CByte(m_transaction And 255)
        frame(5) = CByte(adu.Length)
        adu.CopyTo(frame, 6)
        m_client.GetStream().Write(frame, 0, frame.Length)
        ' The length field counts what follows the six header bytes.
        Dim reply As Byte() = Take(Function(buf) buf.Length >= 6 AndAlso buf.Length >= 6 + buf(4) * 256 + buf(5))
        If reply.Length = 0 Then Return Nothing
        ' The reply echoes the transaction id, and protocol id 0.
        Assert.Equal(New Byte() {frame(0), frame(1), 0, 0}, reply.Take(4).ToArray())
        Assert.Equal(reply.Length - 6, reply(4) * 256 + reply(5))
        Return reply.Skip(6).ToArray()
    End Function

    Public Overrides Sub Dispose()
        m_client.Close()
        MyBase.Dispose()
    End Sub
End Class

''' <summary>
''' Talks Modbus RTU or ASCII to a slave opened on one end of a pair of pseudo-terminals made by
''' socat; the master holds the other end. The coredll stand-in finds the slave's end through the
''' environment variable COM7.
''' </summary>
Friend Class SerialMaster
    Inherits Master
    Public ReadOnly SlaveEnd As String
    Private m_socat As Process
    Private m_line As FileStream

    Public Sub New(ByVal protocol As ProtocolTypes, Optional ByVal setUp As Action(Of DraneNex) = Nothing)
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        SlaveEnd = Path.Combine(dir, "slave")
        Dim masterEnd As String = Path.Combine(dir, "master")
        m_socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & SlaveEnd & " pty,raw,echo=0,link=" & masterEnd) With {.UseShellExecute = False})
        Assert.True(PumpUntil(Function() File.Exists(SlaveEnd) AndAlso File.Exists(masterEnd), 5000))
        Environment.SetEnvironmentVariable("COM7", SlaveEnd)
        Slave.CommPort = 7
        Slave.Protocol = protocol
        If setUp IsNot Nothing Then setUp(Slave)
        Slave.Open()
        Assert.True(PumpUntil(Function() Slave.Connected, 3000))
        m_line = New FileStream(masterEnd, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        StartReading(m_line)
    End Sub

    ''' <summary>Writes the bytes as they are and returns what comes back, if anything.</summary>
    Public Function Send(ByVal frame() As Byte) As Byte()
        m_line.Write(frame, 0, frame.Length)
        m_line.Flush()
        Return Take(Function(buf) False)
    End Function

    ''' <summary>
    ''' Frames the station address and PDU in RTU (CRC, low byte first) or ASCII (LRC), checks
    ''' the reply's checksum and returns the reply unframed, or Nothing when no reply comes.
    ''' </summary>
    Public Function Ask(ByVal ParamArray adu() As Byte) As Byte()
        If Slave.Protocol = ProtocolTypes.RTU Then
            Dim reply As Byte() = Send(RtuFrame(adu))
            If reply.Length = 0 Then Return Nothing
            Dim body As Byte() = reply.Take(reply.Length - 2).ToArray()
            Assert.Equal(RtuFrame(body), reply)
            Return body
        End If
        Dim text As String = System.Text.Encoding.ASCII.GetString(Send(System.Text.Encoding.ASCII.GetBytes(AsciiFrame(adu))))
        If text.Length = 0 Then Return Nothing
        Dim body2((text.Length - 5) \ 2 - 1) As Byte
        For i As Integer = 0 To body2.Length - 1
            body2(i) = Convert.ToByte(text.Substring(1 + 2 * i, 2), 16)
        Next
        Assert.Equal(AsciiFrame(body2), text)
        Return body2
    End Function

    ''' <summary>The Modbus CRC-16: start at FFFF, reflected polynomial A001.</summary>
    Public Shared Function Crc16(ByVal buf() As Byte) As Integer
        Dim crc As Integer = &HFFFF
        For Each b As Byte In buf
            crc = crc Xor b
            For bit As Integer = 0 To 7
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function

    Public Shared Function RtuFrame(ByVal adu() As Byte) As Byte()
        Dim crc As Integer = Crc16(adu)
        Return adu.Concat({CByte(crc And 255), CByte(crc >> 8)}).ToArray()
    End Function

    ''' <summary>The LRC: the byte sum negated, in 8 bits.</summary>
    Public Shared Function Lrc(ByVal adu() As Byte) As Integer
        Return (-adu.Sum(Function(b) CInt(b))) And 255
    End Function

    ''' <summary>':', the bytes in upper-case hex, the LRC, CR LF.</summary>
    Public Shared Function AsciiFrame(ByVal adu() As Byte) As String
        Return ":" & String.Concat(adu.Select(Function(b) b.ToString("X2"))) & Lrc(adu).ToString("X2") & vbCrLf
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        m_socat.Kill()
        m_socat.WaitForExit()
        m_line.Dispose()
    End Sub
End Class
