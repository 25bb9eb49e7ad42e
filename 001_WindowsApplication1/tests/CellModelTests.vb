''' <summary>
''' Rules inside the cell models that every step of a run rests on, checked on the SA and the
''' atrial model alike.
''' </summary>
Public Class CellModelTests

    Private Shared Function Cells() As Object()
        Return {New SACellmodel, New ACellmodel}
    End Function

    <Fact>
    Public Sub CaInactivationLoopRestsInItsDetailedBalance()
        For Each cell In Cells()
            cell.Vm = -40
            cell.Cae = 1.8
            cell.Caf_cyt = 0.0001
            cell.O_CaL = 0.3
            cell.calculateICaL()
            ' The Ca that the channel senses: local Ca while open, cytosolic Ca while closed.
            Dim sensedCa As Double = cell.srkCabindsite * cell.O_CaL + cell.Caf_cyt * (1 - cell.O_CaL)
            ' Every pair of neighbouring states of the U-UCa-CCa-C loop in balance, relative to U.
            Dim C As Double = cell.kUC_CaL / cell.kCU_CaL
            Dim UCa As Double = cell.kUUCa_CaL * sensedCa / cell.kUCaU_CaL
            Dim CCa As Double = C * cell.kCCCa_CaL * sensedCa / cell.kCCaC_CaL
            Dim total As Double = 1 + C + UCa + CCa
            cell.U_CaL = 1 / total
            cell.cC_CaL = C / total
            cell.UCa_CaL = UCa / total

            cell.calculateICaL()

            For Each rate As Double In {cell.dU_CaLdt, cell.dUCa_CaLdt, cell.dcC_CaLdt}
                Assert.Equal(0.0, rate, 12)
            Next
        Next
    End Sub

    <Fact>
    Public Sub RyRsOpenOnlyByCytosolicCaWhileTheLTypeSlowGateIsShut()
        For Each cell In Cells()
            cell.SingleICaL = 0.4
            cell.O_CaL = 0.3
            cell.U_CaL = 0.5
            cell.UCa_CaL = 0.1
            cell.Caf_cyt = 0.0001
            cell.us_CaL = 0
            cell.us_Na = 1

            cell.calculateRyR()

            Assert.Equal(280000 * 0.0001 ^ 2, CDbl(cell.kCO_RyR), 12)
        Next
    End Sub

End Class
