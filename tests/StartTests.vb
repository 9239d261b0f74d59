''' <summary>
''' Opens the ETC window with the program marked offline and checks the value column of each of its
''' sensor grids.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub EtcWindowOpenedOfflineShowsDashesInEveryLabelledRow()
        ui(Sub()
               ecuOnline = False
               main.menuEtc.PerformClick()
               Assert.True(etc.Visible)
               For Each name As String In {"dataGrid", "ppsSensorGrid", "tps1SensorGrid", "tps2SensorGrid"}
                   Dim grid As DataGridView = etcField(name)
                   For row As Integer = 0 To grid.RowCount - 1
                       ' A row with no label must show an empty value.
                       Assert.Equal(If(grid(0, row).Value Is Nothing, "", "--"), grid(1, row).Value)
                   Next
               Next
           End Sub)
    End Sub
End Class
