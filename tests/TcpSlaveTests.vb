Imports ParDraneNex
Imports Xunit

Public Class TcpSlaveTests
    <Fact>
    Public Sub WrittenRegistersReadBack()
        Using m As New TcpMaster()
            Assert.Equal(New Byte() {1, 16, 0, 9, 0, 2}, m.Ask(1, 16, 0, 9, 0, 2, 4, &H12, &H34, &HAB, &HCD))
            Assert.Equal(New Byte() {1, 3, 4, &H12, &H34, &HAB, &HCD}, m.Ask(1, 3, 0, 9, 0, 2))
        End Using
    End Sub
End Class
