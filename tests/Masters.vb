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

    ''' <summary>Waits for at least nCount bytes and takes everything received.</summary>
    Protected Function Take(ByVal nCount As Integer, ByVal nMsec As Integer) As Byte()
        PumpUntil(Function() Count() >= nCount, nMsec)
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
