''' <summary>
''' One test for each job of the ETC window, run through the window as the program joins it, with
''' the stand-in ECU answering frmEthernet.
''' </summary>
Public Class EtcJobTests
    <Fact>
    Public Sub OpenLoadsTheControlsFromWhatConnectRead()
        ui(Sub()
               openConnected()
               With engineData
                   ' Values are set in ECU units: 500 and 4500 are 0.50 V and 4.50 V, 125 on a PWM
                   ' sensor is 12.5 %, and 655 in the primary map is 65.5 %.
                   .etcEnable(0) = 1 : .etcMode = 1 : .etcGainP = 3 : .etcGainI = -2
                   .etcTpsType(0) = ETC_SENSOR_TYPE_ANALOG : .etcTpsFilterType(0) = 2
                   .etcTps0Percent(0) = 500 : .etcTps100Percent(0) = 4500 : .etcTpsLowRange(0) = 200 : .etcTpsHighRange(0) = 4800
                   .etcPpsType(1) = ETC_SENSOR_TYPE_PWM : .etcPps0Percent(1) = 125
                   .etcTpsPrimarySetpointArray(7) = 655 : .etcTpsSecondarySetpointArray(0) = 5 : .etcPpsSetpointArray(10) = 1000
               End With
               ' WriteEtc, with blockStore False, copies each block out of engineData, so the ECU
               ' ends up holding all 20 blocks. Primary point 7, for example, goes to block 17,
               ' field 1, since block 17 holds points 6 to 10.
               For block As Integer = 0 To 19
                   ethernet.WriteEtc(block)
               Next
               ' Clearing engineData before Connect means every value asserted below can only have
               ' come back through ReadEtc's reads of the ECU's blocks.
               engineData = engineDataType.sized()
               main.menuConnect.PerformClick()
               main.menuEtc.PerformClick()

               ' etcEnable(1) was never set, so it reads back as 0 and its box stays clear;
               ' etcMode 1 checks the second mode button.
               Assert.True(CType(etcField("enableCheckBox"), CheckBox())(0).Checked)
               Assert.False(CType(etcField("enableCheckBox"), CheckBox())(1).Checked)
               Assert.True(CType(etcField("modeRadioButton"), RadioButton())(1).Checked)
               Assert.Equal(ETC_SENSOR_TYPE_ANALOG, CType(etcField("sensorCombo"), ComboBox())(0).SelectedIndex)
               Assert.Equal(2, CType(etcField("sensorFilterCombo"), ComboBox())(0).SelectedIndex)
               ' The first four sensorText boxes are TPS sensor 0's 0%, 100%, low and high points
               ' in volts: 500 / 1000 shows as 0.50, with two decimals.
               Assert.Equal({"0.50", "4.50", "0.20", "4.80"}, CType(etcField("sensorText"), TextBox()).Take(4).Select(Function(box) box.Text))
               Assert.Equal(ETC_SENSOR_TYPE_PWM, CType(etcField("ppsCombo"), ComboBox())(1).SelectedIndex)
               ' ppsText holds four boxes for each pedal sensor, so box 4 is sensor 1's 0% point;
               ' as a PWM sensor its 125 reads as tenths of a percent.
               Assert.Equal("12.5", CType(etcField("ppsText"), TextBox())(4).Text)
               ' The three grids are the primary map, the secondary map and the PPS axis, each one
               ' row of points, so cell (7, 0) is point 7.
               Dim grids() As DataGridView = etcField("myGrid")
               Assert.Equal("65.5", grids(0)(7, 0).Value)
               Assert.Equal("0.5", grids(1)(0, 0).Value)
               Assert.Equal("100.0", grids(2)(10, 0).Value)
               Assert.Equal({"3", "-2"}, CType(etcField("controlText"), TextBox()).Select(Function(box) box.Text))
           End Sub)
    End Sub

    <Fact>
    Public Sub EnableWritesBlock0RecoloursTheMapsAndShowsTheChannelsRows()
        ui(Sub()
               openConnected()
               Dim enable() As CheckBox = etcField("enableCheckBox"), grids() As DataGridView = etcField("myGrid")
               Dim data As DataGridView = etcField("dataGrid")
               ' With ETC 1 off, the primary map's cells carry DISABLE_COLOR.
               Assert.Equal(DISABLE_COLOR, grids(0)(0, 0).Style.BackColor)
               enable(1).Checked = True
               ' Block 0's fields are ETC 1 enable, ETC 2 enable, mode and the two manual
               ' voltages; enabling ETC 2 sets only the second.
               ecuPrinted("block 0 written: 0 1 0 0 0 0")
               Assert.Equal(Color.Aquamarine, grids(1)(0, 0).Style.BackColor)
               Assert.Equal(Color.SkyBlue, grids(2)(0, 0).Style.BackColor)
               ' Data rows 4 and 7 follow ETC 2, and rows 3 and 6 follow ETC 1; each is shown only
               ' while its channel is enabled.
               Assert.True(data.Rows(4).Visible And data.Rows(7).Visible)
               Assert.False(data.Rows(3).Visible Or data.Rows(6).Visible)
               enable(0).Checked = True
               ecuPrinted("block 0 written: 1 1 0 0 0 0")
               Assert.True(data.Rows(3).Visible And data.Rows(6).Visible)
               enable(0).Checked = False
               enable(1).Checked = False
               ecuPrinted("block 0 written: 0 0 0 0 0 0")
               Assert.False(data.Rows(4).Visible Or data.Rows(7).Visible)
               ' With both channels off, the PPS axis grid also goes back to DISABLE_COLOR.
               Assert.Equal(DISABLE_COLOR, grids(2)(0, 0).Style.BackColor)
           End Sub)
    End Sub

    <Fact>
    Public Sub ModeWritesBlock0AndEnablesOrZeroesTheTrackBars()
        ui(Sub()
               openConnected()
               Dim mode() As RadioButton = etcField("modeRadioButton"), bars() As TrackBar = etcField("myTrackBar")
               CType(etcField("enableCheckBox"), CheckBox())(0).Checked = True
               ' In mode 0 a track bar is enabled only for an enabled channel, so ETC 2's bar
               ' stays off.
               mode(0).Checked = True
               Assert.True(bars(0).Enabled)
               Assert.False(bars(1).Enabled)
               bars(0).Value = 40
               ecuPrinted("block 0 written: 1 0 0 40 0 0")
               ' Switching to mode 1 writes the mode and zeroes bar 0 in the same write, so the
               ' block reads 1 0 1 0 0 0 rather than keeping 40.
               mode(1).Checked = True
               ecuPrinted("block 0 written: 1 0 1 0 0 0")
               Assert.False(bars(0).Enabled Or bars(1).Enabled)
               Assert.Equal(0, bars(0).Value)
               mode(0).Checked = True
               ecuPrinted("block 0 written: 1 0 0 0 0 0")
               Assert.True(bars(0).Enabled)
           End Sub)
    End Sub

    <Fact>
    Public Sub ManualVoltageWritesBlock0AndShowsVoltsOfTheBattery()
        ui(Sub()
               openConnected()
               ' The readings file is read again for each real-time request, so updateOutputs
               ' below takes battery.cal as 14.
               IO.File.WriteAllText(readingsFile, "battery.cal=14")
               Dim bars() As TrackBar = etcField("myTrackBar"), labels() As Label = etcField("myTrackBarLabel")
               CType(etcField("enableCheckBox"), CheckBox())(1).Checked = True
               etc.updateOutputs()
               ' The label works out as bar × battery / 100: -25 × 14 / 100 = -3.5 V, shown with
               ' one decimal.
               bars(1).Value = -25
               ecuPrinted("block 0 written: 0 1 0 0 -25 0")
               Assert.Equal("ETC #2 Manual Voltage: -3.5", labels(1).Text)
               Assert.Equal("ETC #1 Manual Voltage: 0.0", labels(0).Text)
               ' Stored voltages load into the bars, and moving one keeps the other's.
               engineData.etcEnable(0) = 1 : engineData.etcOpenLoopVoltage(0) = 30 : engineData.etcOpenLoopVoltage(1) = 20
               ' Block 0 now carries ETC 1 enabled with 30 and ETC 2, still enabled from its box
               ' above, with 20. Connect reads the block back, and reopening loads the bars from
               ' engineData.
               ethernet.WriteEtc(0)
               main.menuConnect.PerformClick()
               main.menuEtc.PerformClick()
               Assert.Equal(20, bars(1).Value)
               ' Moving bar 0 writes the whole block, so ETC 2's 20 is sent again alongside the
               ' new 40.
               bars(0).Value = 40
               ecuPrinted("block 0 written: 1 1 0 40 20 0")
           End Sub)
    End Sub

    <Fact>
    Public Sub TpsSensorTypeFilterAndValuesWriteTheirBlocks()
        ui(Sub()
               openConnected()
               Dim combo() As ComboBox = etcField("sensorCombo"), filter() As ComboBox = etcField("sensorFilterCombo")
               Dim box() As TextBox = etcField("sensorText"), label() As Label = etcField("sensorLabel")
               ' TPS sensor 2 uses blocks 6 and 7 (2 + 2 × 2 and the next) and boxes 8 to 11. Its
               ' value box and filter stay hidden while its type is Not Defined.
               showTab("tps2Tab")
               Assert.False(box(8).Visible Or filter(2).Visible)
               combo(2).SelectedIndex = ETC_SENSOR_TYPE_ANALOG
               ecuPrinted("block 6 written: 1 0 0")
               Assert.True(box(8).Visible And filter(2).Visible)
               Assert.Equal("0% Pedal Voltage", label(8).Text)
               filter(2).SelectedIndex = 2
               ecuPrinted("block 7 written: 2 0 0")
               ' Volts become millivolts: 0.5 and 4.5 give 500 and 4500 in block 6's point fields.
               typeInto(box(8), "0.5")
               typeInto(box(9), "4.5")
               ecuPrinted("block 6 written: 1 500 4500")
               typeInto(box(10), "0.25")
               ' 7 V is over the 5 V cap, so 5000 is written and the box is rewritten as 5.00.
               typeInto(box(11), "7")
               ecuPrinted("block 7 written: 2 250 5000")
               Assert.Equal("5.00", box(11).Text)
               ' Changing to PWM keeps the stored 500, which now reads as tenths of a percent,
               ' 50.0.
               combo(2).SelectedIndex = ETC_SENSOR_TYPE_PWM
               ecuPrinted("block 6 written: 2 500 4500")
               Assert.Equal("0% Pedal Duty Cycle", label(8).Text)
               Assert.Equal("50.0", box(8).Text)
               typeInto(box(8), "12.5")
               ecuPrinted("block 6 written: 2 125 4500")
               ' Text that is no number writes nothing within 200 ms and leaves the stored 125 in
               ' engineData.
               typeInto(box(8), "no number")
               Threading.Thread.Sleep(200)
               Assert.Equal("", ecuSaid(Nothing))
               Assert.Equal(125, engineData.etcTps0Percent(2))
           End Sub)
    End Sub

    <Fact>
    Public Sub PedalSensorTypeFilterAndValuesWriteTheirBlocks()
        ui(Sub()
               openConnected()
               Dim combo() As ComboBox = etcField("ppsCombo"), filter() As ComboBox = etcField("ppsFilterCombo")
               Dim box() As TextBox = etcField("ppsText")
               ' Pedal sensor n uses blocks 10 + 2n and 11 + 2n, so sensor 1's type and points go
               ' to block 12 and its filter and limits to block 13.
               combo(1).SelectedIndex = ETC_SENSOR_TYPE_ANALOG
               ecuPrinted("block 12 written: 1 0 0")
               filter(1).SelectedIndex = 3
               ecuPrinted("block 13 written: 3 0 0")
               typeInto(box(4), "1")
               typeInto(box(5), "4")
               ecuPrinted("block 12 written: 1 1000 4000")
               typeInto(box(6), "0.5")
               typeInto(box(7), "4.5")
               ecuPrinted("block 13 written: 3 500 4500")
               ' As PWM, sensor 0 takes percent: 37.5 becomes 375 in block 10, and 95 in box 3,
               ' its high limit, becomes 950 in block 11.
               combo(0).SelectedIndex = ETC_SENSOR_TYPE_PWM
               typeInto(box(0), "37.5")
               ecuPrinted("block 10 written: 2 375 0")
               filter(0).SelectedIndex = 1
               typeInto(box(3), "95")
               ecuPrinted("block 11 written: 1 0 950")
           End Sub)
    End Sub

    <Fact>
    Public Sub MapCellEditsWriteTheirBlocksWithin0To100AndKeepThePedalAxisIncreasing()
        ui(Sub()
               openConnected()
               Dim grids() As DataGridView = etcField("myGrid")
               ' Primary point 3 is in block 16, which holds points 0 to 5; the test expects block
               ' 17 to be written as well.
               editCells(grids(0), 3, 3, "40")
               ecuPrinted("block 16 written: 0 0 0 400 0 0")
               ecuPrinted("block 17 written: 0 0 0 0 0 0")
               ' Columns 6 to 8 of the secondary map are points 6 to 8, the first three fields of
               ' block 19. 150 % is held to 100 %, so 1000 is written, and -5 below is held to 0.
               editCells(grids(1), 6, 8, "150")
               ecuPrinted("block 19 written: 1000 1000 1000 0 0 0")
               Assert.Equal("100.0", grids(1)(7, 0).Value)
               editCells(grids(0), 3, 3, "-5")
               ecuPrinted("block 16 written: 0 0 0 0 0 0")

               showTab("setupTab")
               ' afText(0) is the maximum and afText(1) the minimum, so this auto-fill sets the
               ' pedal axis to 0, 10 … 100 %; points 5 and 6 become 500 and 600.
               CType(etcField("afText"), TextBox())(0).Text = "100"
               CType(etcField("afText"), TextBox())(1).Text = "0"
               CType(etcField("afButton"), Button())(0).PerformClick()
               editCells(grids(2), 5, 5, "45")
               ecuPrinted("block 14 written: 0 100 200 300 400 450")
               ' 65 % would put point 5 above point 6's 60 %, so the edit is refused with a
               ' message, the stored 450 is kept and the cell goes back to 45.0.
               editCells(grids(2), 5, 5, "65")
               Assert.Equal({"PPS axis must be increasing!"}, messages)
               Assert.Equal(450, engineData.etcPpsSetpointArray(5))
               Assert.Equal("45.0", grids(2)(5, 0).Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub InterpolateFillsTheSelectionOfTheFocusedGrid()
        ui(Sub()
               openConnected()
               Dim grids() As DataGridView = etcField("myGrid")
               ' Interpolating needs a grid with focus; with none, only the message appears.
               etc.menuSmooth.PerformClick()
               Assert.Equal({"No Grid Selected!"}, messages)
               editCells(grids(0), 2, 2, "10")
               editCells(grids(0), 6, 6, "30")
               ' Points 2 to 6 run from 100 to 300, so they fill in steps of (300 − 100) / 4 = 50:
               ' 100, 150, 200, 250, 300, written across blocks 16 and 17.
               selectCells(grids(0), 2, 6)
               etc.menuSmooth.PerformClick()
               Assert.Equal({0S, 0S, 100S, 150S, 200S, 250S, 300S, 0S}, engineData.etcTpsPrimarySetpointArray.Take(8))
               ecuPrinted("block 16 written: 0 0 100 150 200 250")
               ecuPrinted("block 17 written: 300 0 0 0 0 0")
               Assert.Equal("15.0", grids(0)(3, 0).Value)

               editCells(grids(1), 0, 0, "50")
               selectCells(grids(1), 0, 2)
               ' Ctrl+H, sent through ProcessCmdKey, interpolates like the menu item: from 500 at
               ' point 0 to 0 at point 2 gives 500, 250, 0 in block 18.
               raise(etc, "ProcessCmdKey", New Message, Keys.Control Or Keys.H)
               ecuPrinted("block 18 written: 500 250 0 0 0 0")
           End Sub)
    End Sub

    <Fact>
    Public Sub AutoFillSpreadsThePedalAxisFromMinToMax()
        ui(Sub()
               openConnected()
               Dim text() As TextBox = etcField("afText"), button() As Button = etcField("afButton")
               showTab("setupTab")
               ' Min 10 and max 90 spread over 11 points in steps of 8 %: 10, 18 … 90, stored as
               ' tenths, 100 to 900. Block 15 holds the last five points, so its sixth field stays
               ' 0.
               text(0).Text = "90"
               text(1).Text = "10"
               button(0).PerformClick()
               ecuPrinted("block 14 written: 100 180 260 340 420 500")
               ecuPrinted("block 15 written: 580 660 740 820 900 0")
               ' A min above the max is refused with a message, and the axis keeps its last point,
               ' 900.
               text(1).Text = "90"
               text(0).Text = "10"
               button(0).PerformClick()
               Assert.Equal({"min must be less than max"}, messages)
               Assert.Equal(900, engineData.etcPpsSetpointArray(10))
           End Sub)
    End Sub

    <Fact>
    Public Sub GainsWriteBlock1()
        ui(Sub()
               openConnected()
               Dim box() As TextBox = etcField("controlText")
               typeInto(box(0), "5")
               ecuPrinted("block 1 written: 5 0 0 0 0 0")
               typeInto(box(1), "-3")
               ecuPrinted("block 1 written: 5 -3 0 0 0 0")
           End Sub)
    End Sub

    <Fact>
    Public Sub ErrorChecksButtonTurnsTheChecksOffAndOn()
        ui(Sub()
               openConnected()
               Dim button As Button = etcField("disableButton")
               ' The first click sends reset code 7, which turns the ECU's error checks off, and
               ' the button turns yellow; the second click sends 8 and turns it lime green.
               button.PerformClick()
               ecuPrinted("reset event counters: 7")
               Assert.Equal(Color.Yellow, button.BackColor)
               Assert.Equal("Click to enable error checks.", button.Text)
               button.PerformClick()
               ecuPrinted("reset event counters: 8")
               Assert.Equal(Color.LimeGreen, button.BackColor)
               Assert.StartsWith("Click to disable error checks.", button.Text)
           End Sub)
    End Sub

    <Fact>
    Public Sub LiveReadingsFillTheGridsUntilTheEcuStopsAnswering()
        ui(Sub()
               openConnected()
               ' Readings the file leaves out read as 0, so every status except
               ' etcTps1SensorStatus is 0.
               IO.File.WriteAllText(readingsFile, "etcPpsAunits=0.375" & vbLf & "etcPpsBunits=2.5" & vbLf & "etcPpsPercent=20.5" &
                   vbLf & "etc1ControlVoltage=4.2" & vbLf & "etcSystemMode=1" & vbLf & "etcA1TpsUnits=0.95" & vbLf & "etcTps1SensorStatus=6")
               Dim data As DataGridView = etcField("dataGrid"), pps As DataGridView = etcField("ppsSensorGrid")
               Dim box() As TextBox = etcField("ppsText")
               ' Pedal sensor 0 is PWM and sensor 1 analog, so A's 0.375 shows as a 37.5 % duty
               ' cycle and B's 2.5 as 2.50 V.
               CType(etcField("enableCheckBox"), CheckBox())(0).Checked = True
               CType(etcField("ppsCombo"), ComboBox())(0).SelectedIndex = ETC_SENSOR_TYPE_PWM
               CType(etcField("ppsCombo"), ComboBox())(1).SelectedIndex = ETC_SENSOR_TYPE_ANALOG
               typeInto(box(1), "90")
               typeInto(box(5), "4.5")
               showTab("ppsTab")
               etc.updateOutputs()
               ' The data grid shows etcPpsPercent in row 1, ETC 1's control voltage in row 6 and
               ' the system mode in row 9, where 1 reads Secondary.
               Assert.Equal({"20.5 %", "4.2 V", "Secondary"}, {data(1, 1).Value, data(1, 6).Value, data(1, 9).Value})
               Assert.Equal({"Duty Cycle (A)", "37.5 %", "Voltage (B)", "2.50 V"}, {pps(0, 0).Value, pps(1, 0).Value, pps(0, 4).Value, pps(1, 4).Value})
               Assert.Equal("Status:" & vbNewLine & "  OK" & vbNewLine, CType(etcField("ppsInfoText"), TextBox).Text)
               Assert.Equal("PPS sensor slope the same" & vbNewLine, CType(etcField("infoText"), TextBox).Text)

               showTab("tps1Tab")
               etc.updateOutputs()
               Assert.Equal("0.95 V", CType(etcField("tps1SensorGrid"), DataGridView)(1, 0).Value)
               ' An etcTps1SensorStatus of 6 is expected to list both TPS 1 sensors as out of
               ' range high.
               Assert.Equal("Status:" & vbNewLine & "  A - Out of Range High" & vbNewLine & "  B - Out of Range High" & vbNewLine,
                            CType(etcField("tps1InfoText"), TextBox).Text)
               showTab("tps2Tab")
               etc.updateOutputs()
               ' ETC 2 was never enabled, so its TPS tab shows Not Enabled rather than a status.
               Assert.Equal("Not Enabled", CType(etcField("tps2InfoText"), TextBox).Text)

               ' Only etcPpsPercent is set, for the refresh that the main window's timer makes
               ' once this block returns.
               IO.File.WriteAllText(readingsFile, "etcPpsPercent=33")
           End Sub)
        ' The main window's timer refreshes the readings while the UI thread is free.
        Threading.Thread.Sleep(600)
        ui(Sub()
               ' The 33 reached the grid through the timer's updateOutputs, not through any call
               ' made here.
               Assert.Equal("33.0 %", CType(etcField("dataGrid"), DataGridView)(1, 1).Value)
               ' When the request fails, exchange sets ecuOnline False and the grid shows -- in
               ' place of the reading.
               ethernet.ecuAddress = deadAddress()
               etc.updateOutputs()
               Assert.False(ecuOnline)
               Assert.Equal("--", CType(etcField("dataGrid"), DataGridView)(1, 1).Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub ClosingHidesTheWindowAndReopeningShowsItWhereItWasMoved()
        ui(Sub()
               openConnected()
               Dim window As frmEtc = etc
               ' The test raises OnResizeEnd itself after moving the window, and expects the
               ' reopened window at this same point.
               window.Location = New Point(123, 77)
               raise(window, "OnResizeEnd", EventArgs.Empty)
               ' While overrideDisposeFlag is set, Close only hides the window, so the menu brings
               ' back the same instance, not disposed.
               window.Close()
               Assert.False(window.Visible Or window.IsDisposed)
               main.menuEtc.PerformClick()
               Assert.Same(window, etc)
               Assert.True(window.Visible)
               Assert.Equal(New Point(123, 77), window.Location)
           End Sub)
    End Sub
End Class
