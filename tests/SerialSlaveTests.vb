Imports ParDraneNex
Imports Xunit

Public Class SerialSlaveTests
    <Fact>
    Public Sub RtuRequestIsAnswered()
        Using m As New SerialMaster(ProtocolTypes.RTU)
            Assert.Equal(New Byte() {1, 6, 0, 4, &H12, &H34}, m.Ask(1, 6, 0, 4, &H12, &H34))
            Assert.Equal(New Byte() {1, 3, 2, &H12, &H34}, m.Ask(1, 3, 0, 4, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub AsciiRequestIsAnswered()
        Using m As New SerialMaster(ProtocolTypes.ASCII)
            Assert.Equal(New Byte() {1, 6, 0, 4, &H12, &H34}, m.Ask(1, 6, 0, 4, &H12, &H34))
            Assert.Equal(New Byte() {1, 3, 2, &H12, &H34}, m.Ask(1, 3, 0, 4, 0, 1))
        End Using
    End Sub
End Class
