''' <summary>
''' The rules and error paths that the ETC window's jobs rest on.
''' </summary>
Public Class EtcRuleTests
    <Fact>
    Public Sub AnEcuThatDoesNotAnswerLeavesTheProgramOfflineSendingNothing()
        ' The menu click is made while ecuAddress names a free local port, so the connect attempt
        ' gets no reply and its single message box text is collected in messages.
        ui(Sub()
               openConnected()
               ethernet.ecuAddress = deadAddress()
               main.menuConnect.PerformClick()
               Assert.False(ecuOnline)
               Assert.Equal({"No answer from the ECU at " & ethernet.ecuAddress}, messages)
               ethernet.ecuAddress = ecuAddress
               CType(etcField("enableCheckBox"), CheckBox())(0).Checked = True
               etc.updateOutputs()
               ' ecuSaid(Nothing) returns at once with whatever is buffered, so this pause gives
               ' the ECU time to print any packet before the check that nothing arrived.
               Threading.Thread.Sleep(200)
               Assert.Equal("", ecuSaid(Nothing))
               Assert.Equal("--", CType(etcField("dataGrid"), DataGridView)(1, 1).Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub PwmPercentsAreCappedAtPlusAndMinus1500()
        ui(Sub()
               ' Inputs are scaled by ten, so -37.5 gives -375, while ±2000 would give ±20000 and
               ' is held at ±15000.
               Assert.Equal(-15000S, raise(etc, "tpsToEcuUnits", -2000.0F))
               Assert.Equal(15000S, raise(etc, "tpsToEcuUnits", 2000.0F))
               Assert.Equal(-375S, raise(etc, "tpsToEcuUnits", -37.5F))
           End Sub)
    End Sub

    <Fact>
    Public Sub SlopeWarningComesOnlyForAPairSlopingTheSameWay()
        ui(Sub()
               openConnected()
               CType(etcField("enableCheckBox"), CheckBox())(0).Checked = True
               Dim info As TextBox = etcField("infoText")
               With engineData
                   ' Sensor 0 rises from 500 to 4500 and sensor 1 falls, so the pair slopes
                   ' opposite ways and no warning is expected.
                   .etcTps0Percent(0) = 500 : .etcTps100Percent(0) = 4500
                   .etcTps0Percent(1) = 4500 : .etcTps100Percent(1) = 500
                   etc.updateOutputs()
                   Assert.Equal("", info.Text)
                   ' Both TPS sensors now fall from 4500 to 500, so the warning appears.
                   .etcTps0Percent(0) = 4500 : .etcTps100Percent(0) = 500
                   etc.updateOutputs()
                   Assert.Equal("TPS sensor slope the same" & vbNewLine, info.Text)
                   ' Only the PPS 0% ends change, so the TPS line stays and the PPS line is
                   ' expected after it.
                   .etcPps0Percent(0) = 900 : .etcPps0Percent(1) = 800
                   etc.updateOutputs()
                   Assert.Equal("TPS sensor slope the same" & vbNewLine & "PPS sensor slope the same" & vbNewLine, info.Text)
               End With
           End Sub)
    End Sub

    <Fact>
    Public Sub SensorStatusListsEveryBitOfBothBytes()
        ui(Sub()
               openConnected()
               ' 31 sets five low bits and 7 sets three, so eight status lines are expected, and
               ' their text must match exactly.
               IO.File.WriteAllText(readingsFile, "etcPpsSensorStatus=31" & vbLf & "etcPpsConfigStatus=7")
               CType(etcField("enableCheckBox"), CheckBox())(1).Checked = True
               showTab("ppsTab")
               etc.updateOutputs()
               Assert.Equal(Join({"Status:", "  Sensors Not Within 5% of Each Other", "  A - Out of Range High", "  B - Out of Range High",
                   "  A - Out of Range Low", "  B - Out of Range Low", "  A - Difference Between Max and Min less that 2.5v",
                   "  B - Difference Between Max and Min less then 2.5v", "  Slope between Sensors the same", ""}, vbNewLine),
                   CType(etcField("ppsInfoText"), TextBox).Text)
           End Sub)
    End Sub

    <Fact>
    Public Sub PedalAxisEndsAreCheckedAgainstTheirOneNeighbour()
        ui(Sub()
               openConnected()
               Dim grids() As DataGridView = etcField("myGrid")
               showTab("setupTab")
               CType(etcField("afText"), TextBox())(0).Text = "100"
               CType(etcField("afText"), TextBox())(1).Text = "0"
               CType(etcField("afButton"), Button())(0).PerformClick()
               ' The axis neighbours stored as 100 and 900 read as 10 and 90, so 15 in the first
               ' cell and 85 in the last cell each break the rising order and give one message.
               editCells(grids(2), 0, 0, "15")
               editCells(grids(2), 10, 10, "85")
               Assert.Equal({"PPS axis must be increasing!", "PPS axis must be increasing!"}, messages)
               editCells(grids(2), 0, 0, "5")
               editCells(grids(2), 10, 10, "95")
               ' Values are stored at ten times the typed value, so the accepted 5 and 95 become
               ' 50 and 950.
               Assert.Equal({50S, 100S, 900S, 950S}, {engineData.etcPpsSetpointArray(0), engineData.etcPpsSetpointArray(1),
                   engineData.etcPpsSetpointArray(9), engineData.etcPpsSetpointArray(10)})
           End Sub)
    End Sub
End Class
