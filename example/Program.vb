Imports System.Windows.Forms
Imports ParDraneNex

''' <summary>
''' A host program for DraneNex, doing the host's part and no more: station 1 with a table of 100,
''' answered over Modbus TCP or a serial line, with every message and outcome printed.
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below hook the slave's RXComplete, TXComplete and
    ''' Outcome events. Main and the three handlers share this one instance.
    ''' </summary>
    Private WithEvents m_Slave As New DraneNex()

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 OrElse (args(0) = "tcp" And args.Length < 3) Then
            Console.Error.WriteLine("usage: DraneNexExample tcp <LocalIPAddr> <IPPort> | rtu <CommPort> | ascii <CommPort>")
            Return 2
        End If
        m_Slave.AddPLCAddr(1, 100)
        m_Slave.ShowMsg = True
        Select Case args(0)
            Case "tcp"
                m_Slave.Protocol = ProtocolTypes.ModTCPIP
                m_Slave.LocalIPAddr = args(1)
                m_Slave.IPPort = CInt(args(2))
                m_Slave.StartServer()
            Case "rtu", "ascii"
                ' RTU and ASCII share one branch: only the protocol value differs, and a serial
                ' port is opened instead of a server being started.
                m_Slave.Protocol = If(args(0) = "rtu", ProtocolTypes.RTU, ProtocolTypes.ASCII)
                m_Slave.CommPort = CInt(args(1))
                m_Slave.Open()
            Case Else
                Console.Error.WriteLine("unknown link: " & args(0))
                Return 2
        End Select
        Console.WriteLine("slave started: " & String.Join(" ", args))
        ' Application.Run with no form pumps messages until the process ends. The slave's listen
        ' timer only ticks while messages are pumped, so Return 0 is reached only if this loop
        ' stops.
        Application.Run()
        Return 0
    End Function

    Private Sub m_Slave_RXComplete(ByVal strIn As String) Handles m_Slave.RXComplete
        Console.WriteLine("RXComplete " & strIn)
    End Sub

    Private Sub m_Slave_TXComplete(ByVal strOut As String) Handles m_Slave.TXComplete
        Console.WriteLine("TXComplete " & strOut)
    End Sub

    Private Sub m_Slave_Outcome(ByVal Result As Integer) Handles m_Slave.Outcome
        Console.WriteLine("Outcome " & Result)
    End Sub
End Module
