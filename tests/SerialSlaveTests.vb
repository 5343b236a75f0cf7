Imports System.Diagnostics
Imports System.Text
Imports ParDraneNex
Imports Xunit

''' <summary>The serial slave's jobs, with a test acting as the master over a socat pair.</summary>
Public Class SerialSlaveTests
    ''' <summary>
    ''' The setUp delegate runs before Open, so these four serial settings are already in place when
    ''' the port is opened.
    ''' </summary>
    <Fact>
    Public Sub RtuSlaveAppliesItsSettingsAndAnswers()
        Using m As New SerialMaster(ProtocolTypes.RTU, Sub(s)
                                                           s.BaudRate = SerialSettings.BaudRate.baud9600
                                                           s.DataBits = SerialSettings.DataBits.dataBits7
                                                           s.Parity = SerialSettings.Parity.parityEven
                                                           s.StopBits = SerialSettings.StopBits.stopBits2
                                                       End Sub)
            ' A pseudo-terminal keeps the speed and stop bits, but always 8 data bits, no parity.
            Dim stty As String = Run("stty", "-F " & m.SlaveEnd & " -a")
            Assert.Contains("speed 9600 baud", stty)
            ' The spaces around cstopb matter: stty prints -cstopb when one stop bit is set, and
            ' that text would otherwise match as well.
            Assert.Contains(" cstopb ", stty)
            Assert.Equal(New Byte() {1, 6, 0, 4, &H12, &H34}, m.Ask(1, 6, 0, 4, &H12, &H34))
            ' Reading two registers from wire address 4 returns the 1234 just written and a second
            ' register that is still zero, with a byte count of 4.
            Assert.Equal(New Byte() {1, 3, 4, &H12, &H34, 0, 0}, m.Ask(1, 3, 0, 4, 0, 2))
            ' The checksums are those of the last request and reply.
            Assert.Equal(SerialMaster.Crc16({1, 3, 0, 4, 0, 2}), m.Slave.RxCheckSum)
            Assert.Equal(SerialMaster.Crc16({1, 3, 4, &H12, &H34, 0, 0}), m.Slave.TxCheckSum)
            ' A refresh turns the slave busy and forgets the checksums.
            m.Slave.RefreshInfo()
            Assert.True(m.Slave.Busy)
            Assert.Equal(0, m.Slave.TxCheckSum + m.Slave.RxCheckSum)
            m.Slave.Close()
            Assert.False(m.Slave.Connected)
            Assert.Null(m.Ask(1, 3, 0, 4, 0, 2))
        End Using
    End Sub

    <Fact>
    Public Sub AsciiSlaveAnswers()
        Using m As New SerialMaster(ProtocolTypes.ASCII)
            Assert.Equal(New Byte() {1, 8, 0, 0, &HAB, &HCD}, m.Ask(1, 8, 0, 0, &HAB, &HCD))
            ' Function 16 writes two registers from wire address 4, and its reply echoes only the
            ' address and quantity. The read after it returns both written values.
            Assert.Equal(New Byte() {1, 16, 0, 4, 0, 2}, m.Ask(1, 16, 0, 4, 0, 2, 4, &H12, &H34, &H56, &H78))
            Assert.Equal(New Byte() {1, 3, 4, &H12, &H34, &H56, &H78}, m.Ask(1, 3, 0, 4, 0, 2))
            Assert.Equal(SerialMaster.Lrc({1, 3, 0, 4, 0, 2}), m.Slave.RxCheckSum)
            Assert.Equal(SerialMaster.Lrc({1, 3, 4, &H12, &H34, &H56, &H78}), m.Slave.TxCheckSum)
        End Using
    End Sub

    <Fact>
    Public Sub BadFramesAreLeftUnanswered()
        Using m As New SerialMaster(ProtocolTypes.RTU)
            Dim frame As Byte() = SerialMaster.RtuFrame({1, 3, 0, 4, 0, 2})
            ' Index 7 is the CRC's high byte, since the frame is six body bytes followed by the
            ' CRC low byte first. Flipping its lowest bit therefore breaks the checksum.
            frame(7) = frame(7) Xor CByte(1)
            Assert.Empty(m.Send(frame))
            Assert.Equal(11, m.LastOutcome())
            Assert.Empty(m.Send(SerialMaster.RtuFrame({1, 7, 0, 4, 0, 2})))
            Assert.Equal(2, m.LastOutcome())
            ' The slave still answers after both bad frames, and the registers read as zero, so
            ' neither bad frame was applied.
            Assert.Equal(New Byte() {1, 3, 4, 0, 0, 0, 0}, m.Ask(1, 3, 0, 4, 0, 2))
        End Using
        Using m As New SerialMaster(ProtocolTypes.ASCII)
            Dim text As String = SerialMaster.AsciiFrame({1, 3, 0, 4, 0, 2})
            ' The colon and the twelve hex digits of the six bytes are kept, but the LRC is set to
            ' 00. The correct LRC is F6: the bytes sum to 10, and -10 in 8 bits is 246.
            Assert.Empty(m.Send(Encoding.ASCII.GetBytes(text.Substring(0, 13) & "00" & vbCrLf)))
            Assert.Equal(11, m.LastOutcome())
            ' Only the start character is changed, from ':' to '!', and this gives a different
            ' outcome, 12.
            Assert.Empty(m.Send(Encoding.ASCII.GetBytes("!" & text.Substring(1))))
            Assert.Equal(12, m.LastOutcome())
            Assert.Equal(New Byte() {1, 3, 4, 0, 0, 0, 0}, m.Ask(1, 3, 0, 4, 0, 2))
        End Using
    End Sub

    <Fact>
    Public Sub LineControlRaisesRtsAndWaitsForCts()
        Using m As New SerialMaster(ProtocolTypes.RTU)
            ' RTS and DTR are on, and the loopback wires them to CTS and DSR.
            Assert.Equal(&H30, m.Slave.LineStatus)
        End Using
        ' This is set before the slave opens. The CTSDelay checked below is expected near this 50
        ' ms, with room for timing slack.
        Environment.SetEnvironmentVariable("COREDLL_CTS_DELAY", "50")
        Try
            Using m As New SerialMaster(ProtocolTypes.RTU, Sub(s)
                                                               s.RTSMode = SerialSettings.RTSMode.rtsDisable
                                                               s.LineControl = True
                                                               s.CTSEnable = True
                                                           End Sub)
                ' With RTS disabled and line control on, LineStatus at rest is &H20 rather than
                ' the &H30 seen with the first slave.
                Assert.Equal(&H20, m.Slave.LineStatus)
                Assert.Equal(New Byte() {1, 3, 2, 0, 0}, m.Ask(1, 3, 0, 4, 0, 1))
                Assert.InRange(m.Slave.CTSDelay, 40, 500)
                ' RTS is down again once the reply is out.
                Assert.Equal(&H20, m.Slave.LineStatus)
                ' CTS later than TimeOut: no reply, and the CTS time-out outcome.
                Environment.SetEnvironmentVariable("COREDLL_CTS_DELAY", "5000")
                ' The 100 ms TimeOut is far below the 5000 ms delay just set, so the wait for CTS
                ' ends long before CTS would come.
                m.Slave.TimeOut = 100
                Assert.Empty(m.Send(SerialMaster.RtuFrame({1, 3, 0, 4, 0, 1})))
                Assert.True(Master.PumpUntil(Function() m.Outcomes.Contains(ErrorCodes.ERR_CTSTIMEOUT), 1000))
            End Using
        Finally
            ' The variable is cleared in Finally so that slaves opened by later tests, which run
            ' one at a time, see no delay.
            Environment.SetEnvironmentVariable("COREDLL_CTS_DELAY", Nothing)
        End Try
    End Sub

    Private Shared Function Run(ByVal strFile As String, ByVal strArgs As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read to the end before WaitForExit, so a full pipe cannot stall the
        ' child process while the test waits for it to exit.
        Run = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
    End Function
End Class
