Imports System.Net.Sockets
Imports ParDraneNex
Imports Xunit

''' <summary>The slave's jobs, with a test acting as the master over Modbus TCP on 127.0.0.1.</summary>
Public Class TcpSlaveTests
    <Fact>
    Public Sub StationTablesAreListedAddedOnceAndCleared()
        Dim s As New DraneNex()
        s.AddPLCAddr(1, 100)
        s.AddPLCAddr(7, 50)
        s.AddPLCAddr(1, 20)
        ' Addresses outside 1-255 and sizes outside 1-65535 are refused.
        s.AddPLCAddr(0, 10)
        s.AddPLCAddr(256, 10)
        s.AddPLCAddr(8, 0)
        ' The third argument True drops the tables already added, stations 1 and 7, before station
        ' 9 is added. The refused calls above add nothing, so only 9 and 10 are left.
        s.AddPLCAddr(9, 10, True)
        s.AddPLCAddr(10, 10)
        Dim list As New ArrayList From {99}
        ' GetPLCAddrList appends to the list it is given, keeping the 99 already there, and
        ' returns the number of stations it added as a Short.
        Assert.Equal(2S, s.GetPLCAddrList(list))
        Assert.Equal(New Object() {99, 9, 10}, list.ToArray())
    End Sub

    <Fact>
    Public Sub StartServerListensUntilCloseServer()
        Dim nPort As Integer
        Using m As New TcpMaster()
            nPort = m.Slave.IPPort
            Assert.True(m.Slave.Connected)
            Assert.Equal(New Byte() {1, 3, 2, 0, 0}, m.Ask(1, 3, 0, 0, 0, 1))
            m.Slave.CloseServer()
            ' After CloseServer nothing listens on the port, so a new connection is refused with a
            ' SocketException.
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", nPort).Close())
        End Using
        ' A port already in use: StartServer throws, and the listen timer is left off.
        Dim other As New TcpListener(Net.IPAddress.Loopback, nPort)
        other.Start()
        Dim s As New DraneNex() With {.LocalIPAddr = "127.0.0.1", .IPPort = nPort}
        Try
            Assert.Throws(Of SocketException)(Sub() s.StartServer())
            Assert.Null(Record.Exception(Sub() Master.PumpUntil(Function() False, 300)))
        Finally
            other.Stop()
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub MastersThatConnectAskAndCloseAreEachAnswered()
        Using m As New TcpMaster()
            ' More masters in a row than the slave holds connections: each closed one is dropped.
            For i As Integer = 1 To 15
                Using c As New TcpClient("127.0.0.1", m.Slave.IPPort)
                    ' The MBAP header is transaction 0 i, protocol 0 and length 6, followed by
                    ' station 1 reading one register at 0. The 11-byte reply has length 5,
                    ' counting station, function, byte count and two data bytes.
                    c.GetStream().Write(New Byte() {0, CByte(i), 0, 0, 0, 6, 1, 3, 0, 0, 0, 1}, 0, 12)
                    ' This client is not the TcpMaster's own, so the test waits on Available while
                    ' pumping instead of using Ask.
                    Assert.True(Master.PumpUntil(Function() c.Available >= 11, 2000), "master " & i & " got no reply")
                    Dim reply(10) As Byte
                    c.GetStream().Read(reply, 0, 11)
                    Assert.Equal(New Byte() {0, CByte(i), 0, 0, 0, 5, 1, 3, 2, 0, 0}, reply)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub WrittenCoilsAreReadBackFromTheirOwnTable()
        Using m As New TcpMaster()
            ' Ten coils from address 3: CD 01 sets 0, 2, 3, 6, 7 and 8 of them.
            Assert.Equal(New Byte() {1, 15, 0, 3, 0, 10}, m.Ask(1, 15, 0, 3, 0, 10, 2, &HCD, &H1))
            Assert.Equal(New Byte() {1, 1, 2, &HCD, &H1}, m.Ask(1, 1, 0, 3, 0, 10))
            ' Starting one coil later shifts the written pattern: coils 1 to 8 are
            ' 0,1,1,0,0,1,1,1. Packed lowest first, that is 11100110, or E6.
            Assert.Equal(New Byte() {1, 1, 1, &HE6}, m.Ask(1, 1, 0, 4, 0, 8))
            Assert.Equal(New Byte() {1, 15, 0, 3, 0, 2}, m.Ask(1, 15, 0, 3, 0, 2, 1, &H2))
            ' Byte 02 turns the coil at wire 3 off and the one at wire 4 on. The low bits 01 of CD
            ' become 10, giving CE, and the second byte 01 stays untouched.
            Assert.Equal(New Byte() {1, 1, 2, &HCE, &H1}, m.Ask(1, 1, 0, 3, 0, 10))
            ' Input coils are a table of their own.
            Assert.Equal(New Byte() {1, 2, 2, 0, 0}, m.Ask(1, 2, 0, 3, 0, 10))
        End Using
    End Sub

    <Fact>
    Public Sub WrittenRegistersAreReadBackFromTheirOwnTable()
        Using m As New TcpMaster()
            Assert.Equal(New Byte() {1, 16, 0, 9, 0, 2}, m.Ask(1, 16, 0, 9, 0, 2, 4, &H12, &H34, &HAB, &HCD))
            Assert.Equal(New Byte() {1, 3, 6, 0, 0, &H12, &H34, &HAB, &HCD}, m.Ask(1, 3, 0, 8, 0, 3))
            ' Input registers are a table of their own.
            Assert.Equal(New Byte() {1, 4, 4, 0, 0, 0, 0}, m.Ask(1, 4, 0, 9, 0, 2))
            ' A read and a longer write in one send: each frame's length comes from its own header.
            Using c As New TcpClient("127.0.0.1", m.Slave.IPPort)
                ' The 27 bytes are a 12-byte read frame followed by a 15-byte write frame whose
                ' MBAP length is 9.
                c.GetStream().Write(New Byte() {0, 1, 0, 0, 0, 6, 1, 3, 0, 9, 0, 1, 0, 2, 0, 0, 0, 9, 1, 16, 0, 9, 0, 1, 2, &H56, &H78}, 0, 27)
                Assert.True(Master.PumpUntil(Function() c.Available >= 23, 2000), "the write got no reply")
                Dim reply(22) As Byte
                c.GetStream().Read(reply, 0, 23)
                ' The replies come back in order, 11 and 12 bytes. The read still returns 1234
                ' because it was handled before the write.
                Assert.Equal(New Byte() {0, 1, 0, 0, 0, 5, 1, 3, 2, &H12, &H34, 0, 2, 0, 0, 0, 6, 1, 16, 0, 9, 0, 1}, reply)
            End Using
            Assert.Equal(New Byte() {1, 3, 2, &H56, &H78}, m.Ask(1, 3, 0, 9, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub SingleWritesAreEchoedAndStored()
        Using m As New TcpMaster()
            Assert.Equal(New Byte() {1, 5, 0, 20, &HFF, 0}, m.Ask(1, 5, 0, 20, &HFF, 0))
            Assert.Equal(New Byte() {1, 5, 0, 21, &HFF, 0}, m.Ask(1, 5, 0, 21, &HFF, 0))
            Assert.Equal(New Byte() {1, 5, 0, 20, 0, 0}, m.Ask(1, 5, 0, 20, 0, 0))
            ' Coil 20 was set and then cleared, and coil 21 set, so the two bits read lowest first
            ' as 02.
            Assert.Equal(New Byte() {1, 1, 1, 2}, m.Ask(1, 1, 0, 20, 0, 2))
            Assert.Equal(New Byte() {1, 6, 0, 0, &H80, &H1}, m.Ask(1, 6, 0, 0, &H80, &H1))
            Assert.Equal(New Byte() {1, 3, 2, &H80, &H1}, m.Ask(1, 3, 0, 0, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub DiagnosticEchoesSubFunctionAndData()
        Using m As New TcpMaster()
            Assert.Equal(New Byte() {1, 8, 0, 0, &HAB, &HCD}, m.Ask(1, 8, 0, 0, &HAB, &HCD))
        End Using
    End Sub

    <Fact>
    Public Sub RequestsPastTheTableGetExceptionTwo()
        Using m As New TcpMaster()
            ' The table of 100 ends at address 100, which one-based addressing puts on the wire as 99.
            Assert.Equal(New Byte() {1, 3, 4, 0, 0, 0, 0}, m.Ask(1, 3, 0, 98, 0, 2))
            ' Wire 98 with quantity 2 covers addresses 99 and 100. Wire 99 with quantity 2 reaches
            ' 101, so the reply is the function code plus 80 hex with exception 2.
            Assert.Equal(New Byte() {1, &H83, 2}, m.Ask(1, 3, 0, 99, 0, 2))
            Assert.Equal(New Byte() {1, &H90, 2}, m.Ask(1, 16, 0, 98, 0, 3, 6, 1, 2, 3, 4, 5, 6))
            ' The refused write of three registers from wire 98 left the first of them at zero.
            Assert.Equal(New Byte() {1, 3, 2, 0, 0}, m.Ask(1, 3, 0, 98, 0, 1))
            Assert.Equal(New Byte() {1, &H81, 2}, m.Ask(1, 1, 0, 100, 0, 1))
            Assert.Equal(New Byte() {1, &H85, 2}, m.Ask(1, 5, &H80, 0, &HFF, 0))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownStationsAndFunctionsGetNoReply()
        Using m As New TcpMaster()
            Assert.Null(m.Ask(2, 3, 0, 0, 0, 1))
            ' Station 2 has no table here, so Ask returns Nothing and the slave records outcome
            ' 109.
            Assert.Equal(109, m.LastOutcome())
            m.Outcomes.Clear()
            ' An unknown function gets no exception reply either, only the same outcome, and the
            ' slave keeps answering afterwards.
            Assert.Null(m.Ask(1, 7, 0, 0, 0, 1))
            Assert.Equal(109, m.LastOutcome())
            Assert.Equal(New Byte() {1, 3, 2, 0, 0}, m.Ask(1, 3, 0, 0, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub HostReadsWhatTheMasterWrote()
        Using m As New TcpMaster(Sub(s) s.AddPLCAddr(2, 10))
            ' Registers 10 to 13 hold 4120 0000 0000 4120: 10.0 high word first, then low word first.
            m.Ask(1, 16, 0, 9, 0, 4, 8, &H41, &H20, 0, 0, 0, 0, &H41, &H20)
            Assert.Equal(1S, m.Slave.PLCAddr)
            Assert.Equal(MemTypes.HoldingRegisters_4, m.Slave.MemType)
            Assert.Equal(&H4120S, m.Slave.InfoShort(10))
            ' InfoByte counts two bytes per register, low byte first: bytes 20 and 21 are register
            ' 10's 20 and 41.
            Assert.Equal(&H20, m.Slave.InfoByte(20))
            Assert.Equal(&H41, m.Slave.InfoByte(21))
            ' When indexed by bit, register 10 starts at bit 160. 4120 hex has bit 5 (20 hex) set
            ' and bit 4 clear.
            Assert.True(m.Slave(10 * 16 + 5))
            Assert.False(m.Slave(10 * 16 + 4))
            Assert.Equal(10.0F, m.Slave.InfoFloat(10))
            ' InfoFloat and InfoInteger join registers 10 and 11 high word first. The Mod variants
            ' join registers 12 and 13 low word first, and both give 41200000.
            Assert.Equal(&H41200000, m.Slave.InfoInteger(10))
            Assert.Equal(10.0F, m.Slave.InfoModFloat(12))
            Assert.Equal(&H41200000, m.Slave.InfoModInteger(12))
            ' Wire coil 12 is coil 13. The write switches MemType to coils, so the indexer now
            ' reads coil numbers.
            m.Ask(1, 5, 0, 12, &HFF, 0)
            Assert.Equal(MemTypes.OutputCoils_0, m.Slave.MemType)
            Assert.True(m.Slave(13))
            Assert.False(m.Slave(12))
            ' The station answered last is the one the host reads.
            m.Ask(2, 3, 0, 0, 0, 1)
            Assert.Equal(2S, m.Slave.PLCAddr)
            Assert.Equal(0S, m.Slave.InfoShort(10))
            m.Slave.PLCAddr = 1
            Assert.Equal(&H4120S, m.Slave.InfoShort(10))
        End Using
    End Sub

    <Fact>
    Public Sub ZeroBasedAndReverseBytesShiftAddressAndByteOrder()
        Using m As New TcpMaster(Sub(s)
                                     s.ZeroBased = True
                                     s.ReverseBytes = True
                                 End Sub)
            ' With ZeroBased the wire address is the address itself, 5. With ReverseBytes each
            ' register is stored byte-swapped, so 1234 is held as 3412.
            Assert.Equal(New Byte() {1, 16, 0, 5, 0, 2}, m.Ask(1, 16, 0, 5, 0, 2, 4, &H12, &H34, &H56, &H78))
            Assert.Equal(5, m.Slave.StartAddr)
            Assert.Equal(2S, m.Slave.DataLength)
            Assert.Equal(&H3412S, m.Slave.InfoShort(5))
            Assert.Equal(New Byte() {1, 3, 4, &H12, &H34, &H56, &H78}, m.Ask(1, 3, 0, 5, 0, 2))
            ' A single write is echoed as it came.
            Assert.Equal(New Byte() {1, 6, 0, 0, &H12, &H34}, m.Ask(1, 6, 0, 0, &H12, &H34))
            Assert.Equal(&H3412S, m.Slave.InfoShort(0))
            ' A single write covers one value: its second word is the value, not a quantity.
            Assert.Equal(1S, m.Slave.DataLength)
            Assert.Equal(New Byte() {1, 5, 0, 1, &HFF, 0}, m.Ask(1, 5, 0, 1, &HFF, 0))
            Assert.Equal(1S, m.Slave.DataLength)
            ' The coil write at wire 1 touched only the coil table, so registers 1 and 2 still
            ' read zero, and DataLength follows the read's quantity.
            Assert.Equal(New Byte() {1, 3, 6, &H12, &H34, 0, 0, 0, 0}, m.Ask(1, 3, 0, 0, 0, 3))
            Assert.Equal(3S, m.Slave.DataLength)
            m.Slave.ReverseBytes = False
            Assert.Equal(New Byte() {1, 3, 2, &H34, &H12}, m.Ask(1, 3, 0, 0, 0, 1))
            m.Slave.ZeroBased = False
            ' Without ZeroBased, wire 4 is address 5, which has held 3412 since the first write
            ' and is now sent without swapping.
            Assert.Equal(New Byte() {1, 3, 2, &H34, &H12}, m.Ask(1, 3, 0, 4, 0, 1))
            Assert.Equal(5, m.Slave.StartAddr)
        End Using
    End Sub

    <Fact>
    Public Sub EnronAddressesHoldThirtyTwoBitValues()
        Using m As New TcpMaster(Sub(s)
                                     s.AddPLCAddr(1, 13000)
                                     s.DeviceType = DeviceTypes.Enron
                                 End Sub)
            ' Wire address 5001 is address 5002, held in slots 5004 and 5005.
            Assert.Equal(New Byte() {1, 6, &H13, &H89, &H41, &H20, 0, 0}, m.Ask(1, 6, &H13, &H89, &H41, &H20, 0, 0))
            Assert.Equal(10.0F, m.Slave.InfoFloat(5002))
            Assert.Equal(&H4120S, m.Slave.InfoShort(5004))
            ' Quantity 2 counts 32-bit values, so eight data bytes fill addresses 5003 and 5004:
            ' 3F800000 is 1.0 and C0000000 is -2.0.
            Assert.Equal(New Byte() {1, 16, &H13, &H8A, 0, 2}, m.Ask(1, 16, &H13, &H8A, 0, 2, 8, &H3F, &H80, 0, 0, &HC0, 0, 0, 0))
            Assert.Equal(1.0F, m.Slave.InfoFloat(5003))
            Assert.Equal(-2.0F, m.Slave.InfoFloat(5004))
            Assert.Equal(New Byte() {1, 3, 12, &H41, &H20, 0, 0, &H3F, &H80, 0, 0, &HC0, 0, 0, 0}, m.Ask(1, 3, &H13, &H89, 0, 3))
            ' Below 5000 a register is 16 bits.
            Assert.Equal(New Byte() {1, 3, 2, 0, 0}, m.Ask(1, 3, 0, 0, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub CustomFunctionCodeReplacesTheReplysCode()
        Using m As New TcpMaster(Sub(s)
                                     s.CFCMode = CFCModeTypes.parCFCCodeOnly
                                     s.CFCCode = &H41
                                 End Sub)
            ' Only the reply's function code changes, to 41 hex; the rest is the usual echo or
            ' read reply.
            Assert.Equal(New Byte() {1, &H41, 0, 0, &H12, &H34}, m.Ask(1, 6, 0, 0, &H12, &H34))
            Assert.Equal(New Byte() {1, &H41, 2, &H12, &H34}, m.Ask(1, 3, 0, 0, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub DemoSlaveStopsAnsweringAfterItsLimit()
        Using m As New TcpMaster(Sub(s) s.Demo = True)
            ' The echoed data carries the count i, so each of the 300 replies is checked on its
            ' own.
            For i As Integer = 1 To 300
                Assert.Equal(New Byte() {1, 8, 0, 0, CByte(i >> 8), CByte(i And 255)}, m.Ask(1, 8, 0, 0, CByte(i >> 8), CByte(i And 255)))
            Next
            m.Outcomes.Clear()
            ' The 301st request gets no reply and outcome 109, the same as an unknown station.
            Assert.Null(m.Ask(1, 3, 0, 0, 0, 1))
            Assert.Equal(109, m.LastOutcome())
            m.Slave.Demo = False
            Assert.NotNull(m.Ask(1, 3, 0, 0, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub MessagesAndOutcomesAreReported()
        Dim rx As New List(Of String)
        Dim tx As New List(Of String)
        Using m As New TcpMaster(Sub(s)
                                     s.ShowMsg = True
                                     AddHandler s.RXComplete, Sub(strIn) rx.Add(strIn)
                                     AddHandler s.TXComplete, Sub(strOut) tx.Add(strOut)
                                 End Sub)
            m.Ask(1, 6, 0, 0, &HAB, &HCD)
            Assert.Equal(0, m.LastOutcome())
            Assert.Equal(0, m.Slave.Result)
            Assert.False(m.Slave.Busy)
            ' RXComplete and TXComplete carry the whole frame in hex, MBAP header included.
            ' Transaction 1231 is TcpMaster's first, and the write reply echoes the request, so
            ' both strings match.
            Assert.Equal(New String() {"123100000006010600 00ABCD".Replace(" ", "")}, rx.ToArray())
            Assert.Equal(New String() {"123100000006010600 00ABCD".Replace(" ", "")}, tx.ToArray())
            m.Ask(1, 3, 0, 0, 0, 1)
            ' This is transaction 1232 with length 5 and two data bytes ABCD: the register read
            ' holds the value written just before.
            Assert.Equal("1232000000050103 02ABCD".Replace(" ", ""), tx(1))
            ' A scan refreshes, which turns the slave busy.
            m.Slave.PollingInterval = 20
            Assert.True(Master.PumpUntil(Function() m.Slave.Busy, 1000))
            m.Slave.PollingInterval = 0
        End Using
        Dim host As New DraneNex()
        ' TruncateFloat cuts to the given decimals downward, not toward zero: 1.239 gives 1.23 but
        ' -1.234 gives -1.24. The third argument compares to nine places.
        Assert.Equal(1.23, host.TruncateFloat(1.239, 2), 9)
        Assert.Equal(-1.24, host.TruncateFloat(-1.234, 2), 9)
    End Sub
End Class
