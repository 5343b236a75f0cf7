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
''' A Modbus master on the far side of a DraneNex slave, as the tests see it. The slave's listen
''' timer only ticks while messages are pumped, so the master pumps them while it waits.
''' </summary>
Friend MustInherit Class Master
    Implements IDisposable
    Public ReadOnly Slave As New DraneNex()
    Public ReadOnly Outcomes As New List(Of Integer)
    Protected ReadOnly Received As New List(Of Byte)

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
            Thread.Sleep(5)
        Loop While sw.ElapsedMilliseconds < nMsec
        Return False
    End Function

    ''' <summary>
    ''' Waits for at least nCount bytes, then until the line is quiet, and takes everything
    ''' received.
    ''' </summary>
    Protected Function Take(ByVal nCount As Integer, ByVal nMsec As Integer) As Byte()
        Dim nLast As Integer = -1
        If PumpUntil(Function() Count() >= nCount, nMsec) Then
            While nLast <> Count()
                nLast = Count()
                PumpUntil(Function() False, 100)
            End While
        End If
        SyncLock Received
            Dim buf As Byte() = Received.ToArray()
            Received.Clear()
            Return buf
        End SyncLock
    End Function

    Private Function Count() As Integer
        SyncLock Received
            Return Received.Count
        End SyncLock
    End Function

    Public Function LastOutcome() As Integer
        PumpUntil(Function() Outcomes.Count > 0, 2000)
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
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Slave.IPPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Slave.LocalIPAddr = "127.0.0.1"
        Slave.Protocol = ProtocolTypes.ModTCPIP
        If setUp IsNot Nothing Then setUp(Slave)
        Slave.StartServer()
        m_client = New TcpClient("127.0.0.1", Slave.IPPort)
        Dim reader As New Thread(AddressOf ReadLoop)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Private Sub ReadLoop()
        Dim buf(255) As Byte
        Try
            Do
                Dim n As Integer = m_client.GetStream().Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                SyncLock Received
                    For i As Integer = 0 To n - 1
                        Received.Add(buf(i))
                    Next
                End SyncLock
            Loop
        Catch
        End Try
    End Sub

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
        Dim reply As Byte() = Take(8, 3000)
        If reply.Length = 0 Then Return Nothing
        ' The reply echoes the transaction id, and its length field counts what follows it.
        Assert.Equal(frame(0), reply(0))
        Assert.Equal(frame(1), reply(1))
        Assert.Equal(0, reply(2) * 256 + reply(3))
        Assert.Equal(reply.Length - 6, reply(4) * 256 + reply(5))
        Dim body(reply.Length - 7) As Byte
        Array.Copy(reply, 6, body, 0, body.Length)
        Return body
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
        Dim reader As New Thread(AddressOf ReadLoop)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Private Sub ReadLoop()
        Dim buf(255) As Byte
        Try
            Do
                Dim n As Integer = m_line.Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                SyncLock Received
                    For i As Integer = 0 To n - 1
                        Received.Add(buf(i))
                    Next
                End SyncLock
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>Writes the bytes as they are and returns what comes back, if anything.</summary>
    Public Function Send(ByVal frame() As Byte) As Byte()
        m_line.Write(frame, 0, frame.Length)
        m_line.Flush()
        Return Take(5, 2000)
    End Function

    ''' <summary>
    ''' Frames the station address and PDU in RTU (CRC) or ASCII (LRC), checks the reply's
    ''' checksum and returns the reply unframed, or Nothing when no reply comes.
    ''' </summary>
    Public Function Ask(ByVal ParamArray adu() As Byte) As Byte()
        If Slave.Protocol = ProtocolTypes.RTU Then
            Dim crc As Integer = Crc16(adu)
            Dim frame(adu.Length + 1) As Byte
            adu.CopyTo(frame, 0)
            frame(adu.Length) = CByte(crc And 255)
            frame(adu.Length + 1) = CByte(crc >> 8)
            Dim reply As Byte() = Send(frame)
            If reply.Length = 0 Then Return Nothing
            Dim body(reply.Length - 3) As Byte
            Array.Copy(reply, body, body.Length)
            crc = Crc16(body)
            Assert.Equal(New Byte() {CByte(crc And 255), CByte(crc >> 8)}, New Byte() {reply(reply.Length - 2), reply(reply.Length - 1)})
            Return body
        End If
        Dim text As String = System.Text.Encoding.ASCII.GetString(Send(System.Text.Encoding.ASCII.GetBytes(AsciiFrame(adu))))
        If text.Length = 0 Then Return Nothing
        Dim unframed((text.Length - 5) \ 2 - 1) As Byte
        For i As Integer = 0 To unframed.Length - 1
            unframed(i) = Convert.ToByte(text.Substring(1 + 2 * i, 2), 16)
        Next
        Assert.Equal(AsciiFrame(unframed), text)
        Return unframed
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

    ''' <summary>':', the bytes in upper-case hex, the LRC (the negated byte sum), CR LF.</summary>
    Public Shared Function AsciiFrame(ByVal adu() As Byte) As String
        Dim sum As Integer = 0
        Dim text As String = ":"
        For Each b As Byte In adu
            sum += b
            text &= b.ToString("X2")
        Next
        Return text & ((-sum) And 255).ToString("X2") & vbCrLf
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        m_socat.Kill()
        m_socat.WaitForExit()
        m_line.Dispose()
    End Sub
End Class
