''' <summary>
''' Edits and monitors throttle control settings for two throttle channels with A and B position
''' sensors, a pedal with A and B sensors, and three 11-point setpoint rows. SetupWindow builds the
''' controls once via SetupFrame while setupFlag is True, which makes the writing handlers return
''' early, and fills them through loadData before clearing setupFlag. Each edit handler stores a
''' changed value in engineData, sends its block through frmEthernet.WriteEtc and reloads via
''' loadData. updateOutputs fills the read-only grids from realTimeData. gridWithFocus and the
''' selected-region fields link the setpoint grids to smoothing and multi-cell edits.
''' </summary>
Public Class frmEtc
    ''' <summary>
    ''' windowNumber indexes saveWindow for this form's stored position and open state. setupFlag
    ''' stays True from construction until the first loadData in SetupWindow has run, and the
    ''' handlers check it so that filling controls during setup sends nothing.
    ''' </summary>
    Private windowNumber As Integer, setupFlag As Boolean
    Dim gridColor As Color
    ''' <summary>
    ''' One checkbox per throttle channel; Tag holds 0 or 1 so the shared handler can index
    ''' engineData.etcEnable directly.
    ''' </summary>
    Private enableCheckBox(1) As CheckBox
    ''' <summary>
    ''' Cell colours for the PPS setpoint grid (axis) and the two TPS setpoint grids, applied by
    ''' setupEnable and restored by myGridEndEdit once an edit ends.
    ''' </summary>
    Private axisForeColor As Color
    Private axisBackColor As Color
    Private gridForeColor As Color
    Private gridBackColor As Color
    ''' <summary>
    ''' Read-only two-column grids with captions in column 0 and live values in column 1, the latter
    ''' written by updateOutputs.
    ''' </summary>
    Private dataGrid As simpleGrid
    Private tps1SensorGrid As simpleGrid
    Private tps2SensorGrid As simpleGrid
    Private ppsSensorGrid As simpleGrid

    ''' <summary>
    ''' Single-bit flag values; each is a distinct power of two, so several can share one byte and
    ''' be tested with And.
    ''' </summary>
    Private Const ETC_STATE_MANUAL As Integer = &H1
    Private Const ETC_STATE_DRIVER_ERROR As Integer = &H4

    ''' <summary>
    ''' Masks for one status byte, eight flags from &amp;H1 to &amp;H80, one per bit.
    ''' </summary>
    Private Const ETC_STATUS_TPS_1_RANGE As Integer = &H1
    Private Const ETC_STATUS_TPS_2_RANGE As Integer = &H2
    Private Const ETC_STATUS_PPS_1_RANGE As Integer = &H4
    Private Const ETC_STATUS_PPS_2_RANGE As Integer = &H8
    Private Const ETC_STATUS_CONTROL_ERROR As Integer = &H10
    Private Const ETC_STATUS_TPS_BOUNDS As Integer = &H20
    Private Const ETC_STATUS_PPS_BOUNDS As Integer = &H40
    Private Const ETC_STATUS_CONFIG As Integer = &H80

    ''' <summary>
    ''' Row indexes into dataGrid's 11 rows. Rows 5 and 8 have no constant and no caption, so
    ''' updateOutputs leaves them blank, and setupLabels hides the trim row.
    ''' </summary>
    Private Const DATA_ROW_STATE As Integer = 0
    Private Const DATA_ROW_PPS As Integer = 1
    Private Const DATA_ROW_TPS_DESIRED As Integer = 2
    Private Const DATA_ROW_TPS_1 As Integer = 3
    Private Const DATA_ROW_TPS_2 As Integer = 4
    Private Const DATA_ROW_CONTROL_VALUE_1 As Integer = 6
    Private Const DATA_ROW_CONTROL_VALUE_2 As Integer = 7
    Private Const DATA_ROW_TRIM As Integer = 10
    Private Const DATA_ROW_MODE_SWITCH As Integer = 9

    ''' <summary>
    ''' Row indexes into the 7-row TPS sensor grids; only rows 0, 1, 4 and 5 get captions, and the
    ''' remaining rows stay blank.
    ''' </summary>
    Private Const DATA_ROW_TPS_VOLTAGE_A As Integer = 0
    Private Const DATA_ROW_TPS_PERCENT_A As Integer = 1
    Private Const DATA_ROW_TPS_VOLTAGE_B As Integer = 4
    Private Const DATA_ROW_TPS_PERCENT_B As Integer = 5

    ''' <summary>
    ''' Same row layout for the pedal sensor grid; updateOutputs relabels the two voltage rows as
    ''' duty cycle when that pedal sensor is PWM.
    ''' </summary>
    Private Const DATA_ROW_PPS_VOLTAGE_A As Integer = 0
    Private Const DATA_ROW_PPS_PERCENT_A As Integer = 1
    Private Const DATA_ROW_PPS_VOLTAGE_B As Integer = 4
    Private Const DATA_ROW_PPS_PERCENT_B As Integer = 5

    ''' <summary>
    ''' Four TPS sensor frames in the order 1A, 1B, 2A, 2B. Index k matches position k of
    ''' engineData's etcTps arrays, and the combo, combo label, filter combo and filter label arrays
    ''' share that index.
    ''' </summary>
    Private sensorFrame(3) As MyFrameBox
    Private sensorCombo(3) As MyComboBox
    Private sensorComboLabel(3) As Label
    Private sensorFilterCombo(3) As MyComboBox
    Private sensorFilterLabel(3) As Label
    ''' <summary>
    ''' Sixteen label and text pairs, four per TPS sensor. Box i belongs to sensor i \ 4 and holds
    ''' field i Mod 4: the 0% point, the 100% point, the low out-of-range limit, then the high
    ''' limit. Box 9, for example, is the 100% point of sensor 2, which is 2A.
    ''' </summary>
    Private sensorLabel(15) As Label
    Private sensorText(15) As MyTextBox
    ''' <summary>
    ''' Pedal counterparts of the sensor controls: frames 0 and 1 are PPS A and B, and ppsText uses
    ''' the same i \ 4 and i Mod 4 layout across eight boxes.
    ''' </summary>
    Private ppsFrame(1) As MyFrameBox
    Private ppsCombo(1) As MyComboBox
    Private ppsComboLabel(1) As Label
    Private ppsFilterCombo(1) As MyComboBox
    Private ppsFilterLabel(1) As Label

    Private ppsLabel(7) As Label
    Private ppsText(7) As MyTextBox

    ''' <summary>
    ''' calFrame groups the three setpoint grids; frame(k) and myGrid(k) are indexed by the
    ''' MY_GRID_* constants below.
    ''' </summary>
    Private calFrame As MyFrameBox
    Private frame(2) As MyFrameBox
    Private myGrid(2) As simpleGrid
    ''' <summary>
    ''' &amp;HFF marks that no setpoint grid has focus; smooth tests for it, and updateSelectedGrid
    ''' given it clears the selection in all three grids.
    ''' </summary>
    Private Const MY_GRID_NONE As Integer = &HFF
    Private Const MY_GRID_TPS_PRI As Integer = 0
    Private Const MY_GRID_TPS_SEC As Integer = 1
    Private Const MY_GRID_PPS As Integer = 2

    ''' <summary>
    ''' infoText sits on the form under dataGrid; the other three sit on their tabs and show decoded
    ''' sensor status.
    ''' </summary>
    Private infoText As TextBox
    Private ppsInfoText As TextBox
    Private tps1InfoText As TextBox
    Private tps2InfoText As TextBox
    Private controlFrame As MyFrameBox
    Private controlText(1) As MyTextBox
    Private controlLabel(1) As Label
    ''' <summary>
    ''' Bounding rectangle of the selected cells, filled by FindMaxMinSelectedRegion and read by
    ''' smooth and by the multi-cell write in myGridEndEdit.
    ''' </summary>
    Private selectedRowMax As Integer
    Private selectedRowMin As Integer
    Private selectedColMax As Integer
    Private selectedColMin As Integer
    Private disableButton As Button
    ''' <summary>
    ''' True while the button shows error checks as disabled; the button click toggles it and the
    ''' form's Leave event resets it to False.
    ''' </summary>
    Private disableState As Boolean

    ''' <summary>
    ''' One manual-voltage bar and one caption per channel; each bar's Tag is 0 or 1.
    ''' </summary>
    Private myTrackBar(1) As TrackBar
    Private myTrackBarLabel(1) As Label

    Private modeRadioButton(1) As RadioButton

    ''' <summary>
    ''' Declared WithEvents so etcTab_DrawItem can attach with Handles; SetupFrame replaces this
    ''' instance, and assigning a WithEvents field moves that handler to the new object.
    ''' </summary>
    Private WithEvents etcTabControl As TabControl = New TabControl
    Private setupTab As TabPage
    Private ppsTab As TabPage
    Private tps1Tab As TabPage, tps2Tab As TabPage
    ''' <summary>
    ''' Each tab's Tag holds one of these values; updateOutputs reads the selected tab's Tag so it
    ''' refreshes only the tab in view.
    ''' </summary>
    Private Const TAB_TAG_SETUP As Integer = 0
    Private Const TAB_TAG_PPS As Integer = 1
    Private Const TAB_TAG_TPS_1 As Integer = 2
    Private Const TAB_TAG_TPS_2 As Integer = 3
    ''' <summary>
    ''' Index of the setpoint grid that last received focus, or MY_GRID_NONE.
    ''' </summary>
    Private gridWithFocus As Byte
    ''' <summary>
    ''' Auto Fill controls: afText(0) is Max and afText(1) is Min, and only afButton(0) is visible.
    ''' </summary>
    Private afFrame As MyFrameBox, afButton(1) As Button, afLabel(1) As Label, afText(1) As MyTextBox

    Private Const SENSOR_RANGE_OK As Integer = 1
    Private Const SENSOR_RANGE_HIGH As Integer = 2
    Private Const SENSOR_RANGE_LOW As Integer = 4
    Private Const SENSOR_NOT_USED As Integer = 8

    ''' <summary>
    ''' Bits of a sensor status byte read by decodeSensorStatusConfig: a disagreement flag, then
    ''' high and low out-of-range flags for sensors A and B.
    ''' </summary>
    Private Const ETC_SENSOR_BOUNDS_BIT As Integer = &H1
    Private Const ETC_SENSOR_HIGH_A_BIT As Integer = &H2
    Private Const ETC_SENSOR_HIGH_B_BIT As Integer = &H4
    Private Const ETC_SENSOR_LOW_A_BIT As Integer = &H8
    Private Const ETC_SENSOR_LOW_B_BIT As Integer = &H10

    ''' <summary>
    ''' Bits of a sensor config byte, decoded in the same function: a range flag for each of A and B
    ''' and one shared slope flag.
    ''' </summary>
    Private Const ETC_SENSOR_RANGE_A_BIT As Integer = &H1
    Private Const ETC_SENSOR_RANGE_B_BIT As Integer = &H2
    Private Const ETC_SENSOR_SLOPE_BIT As Integer = &H4

    ''' <summary>
    ''' Sets font and colour defaults only; the controls are built later by SetupFrame on the first
    ''' SetupWindow call, which is why setupFlag starts True.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        windowNumber = winNum.etc
        setupFlag = True
        Me.Font = New Font("Arial", fontSize8, FontStyle.Regular)
        gridColor = Color.Aquamarine
        disableState = False
        axisBackColor = Color.SkyBlue
        axisForeColor = Color.Black
        gridBackColor = Color.Aquamarine
        gridForeColor = Color.Black
    End Sub
    ''' <summary>
    ''' Keeps the shared windowWithFocus pointing at this window while it is active; Deactivate sets
    ''' it back to winNum.none.
    ''' </summary>
    Private Sub frmActivated(ByVal sender As Object, ByVal e As EventArgs) _
   Handles Me.Activated
        windowWithFocus = winNum.etc
    End Sub
    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As EventArgs) _
   Handles Me.Deactivate
        windowWithFocus = winNum.none
    End Sub
    ''' <summary>
    ''' A user close marks the window as not open in saveWindow, and any close stores the window
    ''' state. With overrideDisposeFlag set, the close is cancelled and the form hidden, so the
    ''' instance and its controls survive; the next SetupWindow then skips SetupFrame because
    ''' setupFlag is already False.
    ''' </summary>
    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = Me.WindowState
        If overrideDisposeFlag Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Shows the form and brings it up to date. SetupFrame creates the controls, loadData fills
    ''' them while setupFlag still blocks writes, and then setupFlag drops so later edits are sent.
    ''' moveWindow has to follow SetupFrame because it positions afFrame and the other built
    ''' controls.
    ''' </summary>
    Public Sub SetupWindow()
        saveWindow(windowNumber).open = True
        ' The stored position applies only in Normal state, and the client area is fixed at 1080
        ' by 460.
        If Me.WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.ClientSize = New Point(1080, 460)
        End If
        Me.WindowState = saveWindow(windowNumber).WindowState
        Me.Visible = True
        Me.Text = "Electronic Throttle Control"
        If setupFlag = True Then SetupFrame()
        loadData()
        setupFlag = False
        moveWindow()
        updateOutputs()
        setupDisableButton()
        setupEnable()
        ' Starts with no grid focused and every setpoint grid's selection cleared, so smoothing
        ' needs a fresh click in a grid.
        gridWithFocus = MY_GRID_NONE
        updateSelectedGrid(gridWithFocus)
    End Sub
    ''' <summary>
    ''' Stores bounds only in Normal state, so a minimized or maximized window does not overwrite
    ''' the saved position.
    ''' </summary>
    Public Sub SaveFormPosition()
        If Me.WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If
    End Sub
    Private Sub frm_ResizeEnd(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Me.SaveFormPosition()
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Builds every control once: the tab control with its four tabs, the enable checkboxes, the
    ''' live data grid, the info boxes, the setpoint grids, the trackbars and the mode buttons, then
    ''' the per-tab frames. Most positions are left to moveWindow; the sizes set here are the ones
    ''' worked out from cell dimensions.
    ''' </summary>
    Private Sub SetupFrame()
        Dim i As Integer, j As Integer
        etcTabControl = New TabControl
        Me.Controls.Add(etcTabControl)
        With etcTabControl
            .Appearance = TabAppearance.Normal
            ' OwnerDrawFixed hands caption drawing to etcTab_DrawItem, and every tab header is 100
            ' by 20.
            .DrawMode = TabDrawMode.OwnerDrawFixed
            .SizeMode = TabSizeMode.Fixed
            .ItemSize = New Size(100, 20)
        End With

        setupTab = New TabPage
        etcTabControl.Controls.Add(setupTab)
        setupTab.Text = "Setup"
        setupTab.Tag = TAB_TAG_SETUP

        ppsTab = New TabPage
        etcTabControl.Controls.Add(ppsTab)
        ppsTab.Text = "Pedal Config"
        ppsTab.Tag = TAB_TAG_PPS

        tps1Tab = New TabPage
        etcTabControl.Controls.Add(tps1Tab)
        tps1Tab.Text = "TPS #1 Config"
        tps1Tab.Tag = TAB_TAG_TPS_1

        tps2Tab = New TabPage
        etcTabControl.Controls.Add(tps2Tab)
        tps2Tab.Text = "TPS #2 Config"
        tps2Tab.Tag = TAB_TAG_TPS_2

        For i = 0 To UBound(enableCheckBox)
            enableCheckBox(i) = New CheckBox
            Me.Controls.Add(enableCheckBox(i))
            With enableCheckBox(i)
                .Tag = i
                .AutoSize = True
            End With
            AddHandler enableCheckBox(i).CheckedChanged, AddressOf enableCheckBoxCheckedChanged
        Next
        enableCheckBox(0).Text = "Enable ETC #1"
        enableCheckBox(1).Text = "Enable ETC #2"

        ' Live data grid: 11 rows of 24 px plus 1 px each give 275 px height, and columns of 120
        ' and 80 plus 1 px each give 202 px width, so the grid fits its cells without scrollbars.
        ' Because it is disabled, it only displays values.
        dataGrid = New simpleGrid
        Me.Controls.Add(dataGrid)
        With dataGrid
            .RowCount = 11
            .ColumnCount = 2
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            .Enabled = False
            Dim tempHeight As Integer = 0
            For i = 0 To .RowCount - 1
                .Rows(i).Height = 24
                tempHeight += .Rows(i).Height + 1
            Next
            .Columns(0).Width = 120
            .Columns(1).Width = 80
            Dim tempWidth As Integer = 0
            For j = 0 To .ColumnCount - 1
                tempWidth += .Columns(j).Width + 1
            Next

            .ClearSelection()
            .Size = New Point(tempWidth, tempHeight)
            For j = 0 To .ColumnCount - 1
                For i = 0 To .RowCount - 1
                    .Item(j, i).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    ' The F0 format applies only to numeric cell values; updateOutputs writes
                    ' strings it has already formatted.
                    .Item(j, i).Style.Format = "F0"
                    .Item(j, i).Style.BackColor = Color.Blue
                    .Item(j, i).Style.ForeColor = Color.White
                    .Item(j, i).Style.Font = New Font("Arial", fontSize10, FontStyle.Regular)
                    ' Selection colours equal the normal colours, so a selected cell looks the
                    ' same as any other.
                    .Item(j, i).Style.SelectionBackColor = .Item(j, i).Style.BackColor
                    .Item(j, i).Style.SelectionForeColor = .Item(j, i).Style.ForeColor
                Next
            Next

        End With

        infoText = New TextBox
        Me.Controls.Add(infoText)
        With infoText
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .ReadOnly = True
            .TabStop = False
        End With

        ppsInfoText = New TextBox
        ppsTab.Controls.Add(ppsInfoText)
        With ppsInfoText
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .ReadOnly = True
            .TabStop = False
        End With

        tps1InfoText = New TextBox
        tps1Tab.Controls.Add(tps1InfoText)
        With tps1InfoText
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .ReadOnly = True
            .TabStop = False
        End With

        tps2InfoText = New TextBox
        tps2Tab.Controls.Add(tps2InfoText)
        With tps2InfoText
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .ReadOnly = True
            .TabStop = False
        End With


        ' Three one-row, 11-column grids: frame(0) and myGrid(0) hold the primary TPS targets, 1
        ' holds the secondary targets and 2 the PPS breakpoints, matching MY_GRID_*. Tag carries
        ' the index for the shared focus and edit handlers.
        calFrame = New MyFrameBox
        setupTab.Controls.Add(calFrame)
        calFrame.Text = "PPS Percent to Desired TPS Percent"
        For i = 0 To UBound(frame)
            frame(i) = New MyFrameBox
            calFrame.Controls.Add(frame(i))
            myGrid(i) = New simpleGrid
            frame(i).Controls.Add(myGrid(i))
            With myGrid(i)
                .Tag = i
                .RowCount = 1
                ' Eleven columns give points 0 through 10, the range that adjustArray's increasing
                ' check and afbuttonClick work over.
                .ColumnCount = 11
                .Location = New Point(10, 20)
                .Visible = True
                AddHandler .GotFocus, AddressOf myGridGotFocus
                AddHandler .CellBeginEdit, AddressOf myGridBeginEdit
                AddHandler .CellEndEdit, AddressOf myGridEndEdit
            End With

        Next
        frame(0).Text = "Desired TPS Percent - Primary"
        frame(1).Text = "Desired TPS Percent - Secondary"
        frame(2).Text = "PPS Percent"


        For i = 0 To UBound(myTrackBar)
            myTrackBar(i) = New TrackBar
            Me.Controls.Add(myTrackBar(i))
            With myTrackBar(i)
                .Orientation = Orientation.Horizontal
                .TickStyle = TickStyle.Both
                .Value = 0
                .Tag = i
                ' Tick spacing and large step are both 10. The -100..100 value is
                ' stored directly as etcOpenLoopVoltage, a percent of battery voltage (see
                ' updateForm).
                .TickFrequency = 10
                .SmallChange = 1
                .LargeChange = 10
                .Minimum = -100
                .Maximum = 100
                .Font = New Font("Arial", fontSize10, FontStyle.Regular)
                .Visible = True
                .Width = 180

            End With
            ' The caption text comes from updateForm, which shows the voltage that the bar's
            ' percent gives.
            myTrackBarLabel(i) = New Label
            Me.Controls.Add(myTrackBarLabel(i))
            With myTrackBarLabel(i)
                .AutoSize = True
                .Font = New Font("Arial", fontSize9, FontStyle.Regular)
            End With
            AddHandler myTrackBar(i).ValueChanged, AddressOf myTrackBarValueChanged
        Next

        ' The two buttons share a container and so exclude each other. Switching raises
        ' CheckedChanged on both, so updateManualMode runs twice, but it sends block 0 at most
        ' once because etcMode already matches on the second pass.
        For i = 0 To UBound(modeRadioButton)
            modeRadioButton(i) = New RadioButton
            Me.Controls.Add(modeRadioButton(i))
            With modeRadioButton(i)
                .AutoSize = True
            End With
            AddHandler modeRadioButton(i).CheckedChanged, AddressOf modeRadioButtonCheckedChanged
        Next
        modeRadioButton(0).Text = "Mode: Manual"
        modeRadioButton(1).Text = "Mode: TPS Control"

        ' The order matters: setupLabels writes into grids created by setupSensorFrame and
        ' setupPpsFrame, and setupControlFrame creates disableButton, which setupDisableButton in
        ' SetupWindow needs.
        Call setupSensorFrame()
        setupAutoFill()
        setupPpsFrame()
        setupControlFrame()
        setupLabels()
        updateForm()
    End Sub
    ''' <summary>
    ''' Reports when TPS sensors 1A and 1B, or pedal sensors A and B, have slopes of the same sign,
    ''' where slope is the 100% point minus the 0% point in ECU units. With 1A at 100 to 900 (slope
    ''' 800) and 1B at 900 to 100 (slope -800) nothing is reported; if both rose, the TPS line would
    ''' appear. A zero slope never matches. With both channels disabled the box is cleared.
    ''' </summary>
    Private Sub updateInfoText()
        Dim s1 As Single, s2 As Single, temp As String = ""
        If engineData.etcEnable(0) > 0 Or engineData.etcEnable(1) > 0 Then
            s1 = engineData.etcTps100Percent(0) - engineData.etcTps0Percent(0)
            s2 = engineData.etcTps100Percent(1) - engineData.etcTps0Percent(1)
            If s1 > 0 And s2 > 0 Then
                temp &= "TPS sensor slope the same" + vbNewLine
            End If
            If s1 < 0 And s2 < 0 Then
                temp &= "TPS sensor slope the same" + vbNewLine
            End If

            ' Same test on the pedal sensors A and B.
            s1 = engineData.etcPps100Percent(0) - engineData.etcPps0Percent(0)
            s2 = engineData.etcPps100Percent(1) - engineData.etcPps0Percent(1)
            If s1 > 0 And s2 > 0 Then
                temp &= "PPS sensor slope the same" + vbNewLine
            End If
            If s1 < 0 And s2 < 0 Then
                temp &= "PPS sensor slope the same" + vbNewLine
            End If
        Else
            temp = ""
        End If
        infoText.Text = temp
    End Sub
    Private Sub setupControlFrame()
        Dim i As Integer
        controlFrame = New MyFrameBox
        setupTab.Controls.Add(controlFrame)
        controlFrame.Text = "Control"
        For i = 0 To UBound(controlText)
            controlText(i) = New MyTextBox
            controlFrame.Controls.Add(controlText(i))
            With controlText(i)
                .myFormat = "F0"
                .myMinValue = -10
                .myMaxValue = 10
                .Width = 100
                .TextAlign = HorizontalAlignment.Center
                .Tag = i
            End With
            AddHandler controlText(i).LostFocus, AddressOf controlTextLostFocus
            controlLabel(i) = New Label
            controlFrame.Controls.Add(controlLabel(i))
            With controlLabel(i)
                .AutoSize = True
            End With
        Next
        controlLabel(0).Text = "P Gain"
        controlLabel(1).Text = "I Gain"

        disableButton = New Button
        Me.Controls.Add(disableButton)
        With disableButton
            AddHandler .Click, AddressOf disableButtonClick
        End With

    End Sub

    ''' <summary>
    ''' Builds the four TPS sensor frames (1A and 1B on the first TPS tab, 2A and 2B on the second),
    ''' their type and filter combos, the sixteen value boxes and the two live sensor grids.
    ''' </summary>
    Private Sub setupSensorFrame()
        Dim i As Integer, j As Integer
        For i = 0 To UBound(sensorFrame)
            sensorFrame(i) = New MyFrameBox
        Next
        sensorFrame(0).Text = "ETC #1 TPS A  (1A)"
        sensorFrame(1).Text = "ETC #1 TPS B  (1B)"
        tps1Tab.Controls.Add(sensorFrame(0))
        tps1Tab.Controls.Add(sensorFrame(1))

        sensorFrame(2).Text = "ETC #2 TPS A  (2A)"
        sensorFrame(3).Text = "ETC #2 TPS B  (2B)"
        tps2Tab.Controls.Add(sensorFrame(2))
        tps2Tab.Controls.Add(sensorFrame(3))

        For i = 0 To UBound(sensorCombo)
            sensorCombo(i) = New MyComboBox
            sensorFrame(i).Controls.Add(sensorCombo(i))
            With sensorCombo(i)
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                .Items.Clear()
                ' Combo item order has to match the sensor type codes, because loadData sets
                ' SelectedIndex straight from etcTpsType and the handler stores SelectedIndex
                ' back.
                For j = 0 To UBound(etcSensorTypeArray)
                    .Items.Add(etcSensorTypeArray(j))
                Next
                .Tag = i
            End With

            sensorComboLabel(i) = New Label
            sensorFrame(i).Controls.Add(sensorComboLabel(i))
            With sensorComboLabel(i)
                .AutoSize = True
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = "Type: "
            End With
            AddHandler sensorCombo(i).SelectedIndexChanged, AddressOf sensorComboSelectedIndexChanged
        Next
        For i = 0 To UBound(sensorFilterCombo)
            sensorFilterCombo(i) = New MyComboBox
            sensorFrame(i).Controls.Add(sensorFilterCombo(i))
            With sensorFilterCombo(i)
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                .Items.Clear()
                For j = 0 To UBound(filterTypeArray)
                    .Items.Add(filterTypeArray(j))
                Next
                .Tag = i
            End With
            AddHandler sensorFilterCombo(i).SelectedIndexChanged, AddressOf sensorFilterComboSelectedIndexChanged
            sensorFilterLabel(i) = New Label
            sensorFrame(i).Controls.Add(sensorFilterLabel(i))
            With sensorFilterLabel(i)
                .AutoSize = True
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = "Filter "
            End With
        Next

        ' j picks the frame: boxes 0 to 3 go to frame 0, 4 to 7 to frame 1, 8 to 11 to frame 2 and
        ' 12 to 15 to frame 3.
        j = 0
        For i = 0 To 15
            sensorLabel(i) = New Label
            sensorText(i) = New MyTextBox
            If i = 4 Then j = 1
            If i = 8 Then j = 2
            If i = 12 Then j = 3
            sensorFrame(j).Controls.Add(sensorLabel(i))
            sensorFrame(j).Controls.Add(sensorText(i))
            With sensorLabel(i)
                .AutoSize = True
            End With
            With sensorText(i)
                .Width = 75
                .myFormat = "F2"
                ' The 0 to 100 bounds and the F2 format are starting values; loadData switches the
                ' format to F1 for PWM sensors.
                .myMinValue = 0
                .myMaxValue = 100
                .TextAlign = HorizontalAlignment.Center
                .Tag = i
                AddHandler sensorText(i).LostFocus, AddressOf sensorTextLostFocus
            End With
        Next
        Call updateSensorLabels()

        ' ------------------------- ETC 1 ----------------------------
        tps1SensorGrid = New simpleGrid
        tps1Tab.Controls.Add(tps1SensorGrid)
        ' 7 rows of 25 px give a height of 175 px, and columns of 121 and 141 px give a width of
        ' 262 px; the TPS #2 and pedal grids below repeat these sizes.
        With tps1SensorGrid
            .RowCount = 7
            .ColumnCount = 2
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            .Enabled = False
            Dim tempHeight As Integer = 0
            For j = 0 To .RowCount - 1
                .Rows(j).Height = 24
                tempHeight += .Rows(j).Height + 1
            Next
            .Columns(0).Width = 120
            .Columns(1).Width = 140
            Dim tempWidth As Integer = 0
            For i = 0 To .ColumnCount - 1
                tempWidth += .Columns(i).Width + 1
            Next

            .ClearSelection()
            .Size = New Point(tempWidth, tempHeight)
            For i = 0 To .ColumnCount - 1
                For j = 0 To .RowCount - 1
                    .Item(i, j).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(i, j).Style.Format = "F0"
                    .Item(i, j).Style.BackColor = Color.Blue
                    .Item(i, j).Style.ForeColor = Color.White
                    .Item(i, j).Style.Font = New Font("Arial", fontSize10, FontStyle.Regular)
                    .Item(i, j).Style.SelectionBackColor = .Item(i, j).Style.BackColor
                    .Item(i, j).Style.SelectionForeColor = .Item(i, j).Style.ForeColor
                Next
            Next

        End With

        ' ------------------------- ETC 2 ----------------------------

        tps2SensorGrid = New simpleGrid
        tps2Tab.Controls.Add(tps2SensorGrid)
        With tps2SensorGrid
            Dim tempHeight As Integer = 0, tempWidth As Integer = 0

            .RowCount = 7
            .ColumnCount = 2
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            .Enabled = False
            tempHeight = 0
            For j = 0 To .RowCount - 1
                .Rows(j).Height = 24
                tempHeight += .Rows(j).Height + 1
            Next
            .Columns(0).Width = 120
            .Columns(1).Width = 140
            tempWidth = 0
            For i = 0 To .ColumnCount - 1
                tempWidth += .Columns(i).Width + 1
            Next

            .ClearSelection()
            .Size = New Point(tempWidth, tempHeight)
            For i = 0 To .ColumnCount - 1
                For j = 0 To .RowCount - 1
                    .Item(i, j).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(i, j).Style.Format = "F0"
                    .Item(i, j).Style.BackColor = Color.Blue
                    .Item(i, j).Style.ForeColor = Color.White
                    .Item(i, j).Style.Font = New Font("Arial", fontSize10, FontStyle.Regular)
                    .Item(i, j).Style.SelectionBackColor = .Item(i, j).Style.BackColor
                    .Item(i, j).Style.SelectionForeColor = .Item(i, j).Style.ForeColor
                Next
            Next

        End With


    End Sub
    ''' <summary>
    ''' Pedal version of setupSensorFrame: two frames on the pedal tab, eight value boxes and the
    ''' live pedal grid.
    ''' </summary>
    Private Sub setupPpsFrame()
        Dim i As Integer, j As Integer

        For i = 0 To UBound(ppsFrame)
            ppsFrame(i) = New MyFrameBox
            ppsTab.Controls.Add(ppsFrame(i))
        Next
        ppsFrame(0).Text = "PPS A"
        ppsFrame(1).Text = "PPS B"
        For i = 0 To UBound(ppsCombo)
            ppsCombo(i) = New MyComboBox
            ppsFrame(i).Controls.Add(ppsCombo(i))
            With ppsCombo(i)
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                .Items.Clear()
                For j = 0 To UBound(etcSensorTypeArray)
                    .Items.Add(etcSensorTypeArray(j))
                Next
                .Tag = i
            End With
            AddHandler ppsCombo(i).SelectedIndexChanged, AddressOf ppsComboSelectedIndexChanged
            ppsComboLabel(i) = New Label
            ppsFrame(i).Controls.Add(ppsComboLabel(i))
            With ppsComboLabel(i)
                .AutoSize = True
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = "Type: "
            End With
        Next
        For i = 0 To UBound(ppsFilterCombo)
            ppsFilterCombo(i) = New MyComboBox
            ppsFrame(i).Controls.Add(ppsFilterCombo(i))
            With ppsFilterCombo(i)
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                .Items.Clear()
                For j = 0 To UBound(filterTypeArray)
                    .Items.Add(filterTypeArray(j))
                Next
                .Tag = i
            End With
            AddHandler ppsFilterCombo(i).SelectedIndexChanged, AddressOf ppsFilterComboSelectedIndexChanged
            ppsFilterLabel(i) = New Label
            ppsFrame(i).Controls.Add(ppsFilterLabel(i))
            With ppsFilterLabel(i)
                .AutoSize = True
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = "Filter "
            End With
        Next
        j = 0
        ' Boxes 0 to 3 land in frame 0 and boxes 4 to 7 in frame 1.
        For i = 0 To 7
            ppsLabel(i) = New Label
            ppsText(i) = New MyTextBox
            If i = 4 Then j = 1
            If i = 8 Then j = 2
            If i = 12 Then j = 3
            ppsFrame(j).Controls.Add(ppsLabel(i))
            ppsFrame(j).Controls.Add(ppsText(i))
            With ppsLabel(i)
                .AutoSize = True
            End With
            With ppsText(i)
                .Width = 75
                .myFormat = "F2"
                .myMinValue = 0
                .myMaxValue = 100
                .TextAlign = HorizontalAlignment.Center
                .Tag = i
                AddHandler ppsText(i).LostFocus, AddressOf ppsTextLostFocus
            End With
        Next
        Call updatePpsLabels()

        ppsSensorGrid = New simpleGrid
        ppsTab.Controls.Add(ppsSensorGrid)
        With ppsSensorGrid
            Dim tempHeight As Integer = 0, tempWidth As Integer = 0

            .RowCount = 7
            .ColumnCount = 2
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False
            .Visible = True
            .ScrollBars = ScrollBars.None
            .Enabled = False
            tempHeight = 0
            For j = 0 To .RowCount - 1
                .Rows(j).Height = 24
                tempHeight += .Rows(j).Height + 1
            Next
            .Columns(0).Width = 120
            .Columns(1).Width = 140
            tempWidth = 0
            For i = 0 To .ColumnCount - 1
                tempWidth += .Columns(i).Width + 1
            Next

            .ClearSelection()
            .Size = New Point(tempWidth, tempHeight)
            For i = 0 To .ColumnCount - 1
                For j = 0 To .RowCount - 1
                    .Item(i, j).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .Item(i, j).Style.Format = "F0"
                    .Item(i, j).Style.BackColor = Color.Blue
                    .Item(i, j).Style.ForeColor = Color.White
                    .Item(i, j).Style.Font = New Font("Arial", fontSize10, FontStyle.Regular)
                    .Item(i, j).Style.SelectionBackColor = .Item(i, j).Style.BackColor
                    .Item(i, j).Style.SelectionForeColor = .Item(i, j).Style.ForeColor
                Next
            Next

        End With

    End Sub
    ''' <summary>
    ''' Writes fixed captions into column 0. When offline, updateOutputs uses a blank caption to
    ''' choose between showing nothing and showing '--', and it overwrites the pedal voltage
    ''' captions to match each sensor's type.
    ''' </summary>
    Public Sub setupLabels()

        dataGrid.Item(0, DATA_ROW_STATE).Value = "State"
        dataGrid.Item(0, DATA_ROW_PPS).Value = "PPS"
        dataGrid.Item(0, DATA_ROW_TPS_1).Value = "TPS #1"
        dataGrid.Item(0, DATA_ROW_TPS_2).Value = "TPS #2"
        dataGrid.Item(0, DATA_ROW_TPS_DESIRED).Value = "Desired TPS"
        dataGrid.Item(0, DATA_ROW_CONTROL_VALUE_1).Value = "ETC #1"
        dataGrid.Item(0, DATA_ROW_CONTROL_VALUE_2).Value = "ETC #2"
        dataGrid.Item(0, DATA_ROW_TRIM).Value = "Trim"
        ' The trim row keeps its caption but is hidden.
        dataGrid.Rows(DATA_ROW_TRIM).Visible = False
        dataGrid.Item(0, DATA_ROW_MODE_SWITCH).Value = "Pedal to TPS"

        tps1SensorGrid.Item(0, DATA_ROW_TPS_VOLTAGE_A).Value = "Voltage (1A)"
        tps1SensorGrid.Item(0, DATA_ROW_TPS_PERCENT_A).Value = "Percent (1A)"
        tps1SensorGrid.Item(0, DATA_ROW_TPS_VOLTAGE_B).Value = "Voltage (1B)"
        tps1SensorGrid.Item(0, DATA_ROW_TPS_PERCENT_B).Value = "Percent (1B)"

        tps2SensorGrid.Item(0, DATA_ROW_TPS_VOLTAGE_A).Value = "Voltage (2A)"
        tps2SensorGrid.Item(0, DATA_ROW_TPS_PERCENT_A).Value = "Percent (2A)"
        tps2SensorGrid.Item(0, DATA_ROW_TPS_VOLTAGE_B).Value = "Voltage (2B)"
        tps2SensorGrid.Item(0, DATA_ROW_TPS_PERCENT_B).Value = "Percent (2B)"


        ppsSensorGrid.Item(0, DATA_ROW_PPS_VOLTAGE_A).Value = "Voltage (A)"
        ppsSensorGrid.Item(0, DATA_ROW_PPS_PERCENT_A).Value = "Percent (A)"
        ppsSensorGrid.Item(0, DATA_ROW_PPS_VOLTAGE_B).Value = "Voltage (B)"
        ppsSensorGrid.Item(0, DATA_ROW_PPS_PERCENT_B).Value = "Percent (B)"

    End Sub

    ''' <summary>
    ''' Refreshes live values. It reads real-time data first and builds the pedal strings, which
    ''' depend on each sensor's type, before the online check, so the pedal captions follow the type
    ''' even offline. Offline, every captioned row shows '--'. Online, the grids update only when
    ''' either channel is enabled, and only the selected tab's sensor grid and info box are
    ''' refreshed.
    ''' </summary>
    Public Sub updateOutputs()
        frmEthernet.ReadEtcRealTime()
        Dim temp1 As String, temp2 As String
        Dim v1 As Integer, index As Object
        Dim temp As Single

        If engineData.etcPpsType(0) = ETC_SENSOR_TYPE_PWM Then
            ppsSensorGrid.Item(0, DATA_ROW_PPS_VOLTAGE_A).Value = "Duty Cycle (A)"
            ' A PWM reading is a fraction of one, and multiplying by 100 gives percent, so 0.425
            ' shows as 42.5 %.
            temp = realTimeData.etcPpsAunits * 100
            temp1 = temp.ToString("F1") + " %"
        Else
            ppsSensorGrid.Item(0, DATA_ROW_PPS_VOLTAGE_A).Value = "Voltage (A)"
            temp1 = realTimeData.etcPpsAunits.ToString("F2") + " V"
        End If
        If engineData.etcPpsType(1) = ETC_SENSOR_TYPE_PWM Then
            ppsSensorGrid.Item(0, DATA_ROW_PPS_VOLTAGE_B).Value = "Duty Cycle (B)"
            temp = realTimeData.etcPpsBunits * 100
            temp2 = temp.ToString("F1") + " %"
        Else
            ppsSensorGrid.Item(0, DATA_ROW_PPS_VOLTAGE_B).Value = "Voltage (B)"
            temp2 = realTimeData.etcPpsBunits.ToString("F2") + " V"
        End If

        ' In all four grids, uncaptioned rows are set blank and captioned rows get '--'.
        If Not ecuOnline Then
            For v1 = 0 To dataGrid.RowCount - 1
                If dataGrid.Item(0, v1).Value = "" Then
                    dataGrid.Item(1, v1).Value = ""
                Else
                    dataGrid.Item(1, v1).Value = "--"
                End If
            Next
            For v1 = 0 To ppsSensorGrid.RowCount - 1
                If ppsSensorGrid.Item(0, v1).Value = "" Then
                    ppsSensorGrid.Item(1, v1).Value = ""
                Else
                    ppsSensorGrid.Item(1, v1).Value = "--"
                End If
            Next
            For v1 = 0 To tps1SensorGrid.RowCount - 1
                If tps1SensorGrid.Item(0, v1).Value = "" Then
                    tps1SensorGrid.Item(1, v1).Value = ""
                Else
                    tps1SensorGrid.Item(1, v1).Value = "--"
                End If
            Next
            For v1 = 0 To tps2SensorGrid.RowCount - 1
                If tps2SensorGrid.Item(0, v1).Value = "" Then
                    tps2SensorGrid.Item(1, v1).Value = ""
                Else
                    tps2SensorGrid.Item(1, v1).Value = "--"
                End If
            Next

        Else

            If engineData.etcEnable(0) > 0 Or engineData.etcEnable(1) > 0 Then
                dataGrid.Item(1, DATA_ROW_STATE).Value = ""
                dataGrid.Item(1, DATA_ROW_PPS).Value = realTimeData.etcPpsPercent.ToString("F1") + " %"
                dataGrid.Item(1, DATA_ROW_TPS_DESIRED).Value = realTimeData.etcTpsDesiredPercent.ToString("F1") + " %"
                dataGrid.Item(1, DATA_ROW_TPS_1).Value = realTimeData.etc1TpsPercent.ToString("F1") + " %"
                dataGrid.Item(1, DATA_ROW_CONTROL_VALUE_1).Value = realTimeData.etc1ControlVoltage.ToString("F1") + " V"
                dataGrid.Item(1, DATA_ROW_TPS_2).Value = realTimeData.etc2TpsPercent.ToString("F1") + " %"
                dataGrid.Item(1, DATA_ROW_CONTROL_VALUE_2).Value = realTimeData.etc2ControlVoltage.ToString("F1") + " V"
                ' etcSystemMode 0 shows Primary, and any other value shows Secondary.
                If realTimeData.etcSystemMode = 0 Then
                    dataGrid.Item(1, DATA_ROW_MODE_SWITCH).Value = "Primary"
                Else
                    dataGrid.Item(1, DATA_ROW_MODE_SWITCH).Value = "Secondary"
                End If

                ' Tag is read as an Object and compared late-bound with the TAB_TAG_* constants;
                ' the setup tab has no sensor grid to fill.
                index = etcTabControl.SelectedTab.Tag
                '----------------- setup tab -------------------------
                If index = TAB_TAG_SETUP Then

                ElseIf index = TAB_TAG_PPS Then
                    ppsSensorGrid.Item(1, DATA_ROW_PPS_VOLTAGE_A).Value = temp1
                    ppsSensorGrid.Item(1, DATA_ROW_PPS_VOLTAGE_B).Value = temp2
                    ppsSensorGrid.Item(1, DATA_ROW_PPS_PERCENT_A).Value = realTimeData.etcPpsApercent.ToString("F1") + " %"
                    ppsSensorGrid.Item(1, DATA_ROW_PPS_PERCENT_B).Value = realTimeData.etcPpsBpercent.ToString("F1") + " %"
                    ppsInfoText.Text = decodeSensorStatusConfig(realTimeData.etcPpsSensorStatus, realTimeData.etcPpsConfigStatus)
                ElseIf index = TAB_TAG_TPS_1 Then
                    tps1SensorGrid.Item(1, DATA_ROW_TPS_VOLTAGE_A).Value = realTimeData.etcA1TpsUnits.ToString("F2") + " V"
                    tps1SensorGrid.Item(1, DATA_ROW_TPS_VOLTAGE_B).Value = realTimeData.etcB1TpsUnits.ToString("F2") + " V"
                    tps1SensorGrid.Item(1, DATA_ROW_TPS_PERCENT_A).Value = realTimeData.etcA1TpsPercent.ToString("F1") + " %"
                    tps1SensorGrid.Item(1, DATA_ROW_TPS_PERCENT_B).Value = realTimeData.etcB1TpsPercent.ToString("F1") + " %"
                    ' A disabled channel shows Not Enabled instead of its decoded status.
                    If engineData.etcEnable(0) > 0 Then
                        tps1InfoText.Text = decodeSensorStatusConfig(realTimeData.etcTps1SensorStatus, realTimeData.etcTps1ConfigStatus)
                    Else
                        tps1InfoText.Text = "Not Enabled"
                    End If
                ElseIf index = TAB_TAG_TPS_2 Then
                    tps2SensorGrid.Item(1, DATA_ROW_TPS_VOLTAGE_A).Value = realTimeData.etcA2TpsUnits.ToString("F2") + " V"
                    tps2SensorGrid.Item(1, DATA_ROW_TPS_VOLTAGE_B).Value = realTimeData.etcB2TpsUnits.ToString("F2") + " V"
                    tps2SensorGrid.Item(1, DATA_ROW_TPS_PERCENT_A).Value = realTimeData.etcA2TpsPercent.ToString("F1") + " %"
                    tps2SensorGrid.Item(1, DATA_ROW_TPS_PERCENT_B).Value = realTimeData.etcB2TpsPercent.ToString("F1") + " %"
                    If engineData.etcEnable(1) > 0 Then
                        tps2InfoText.Text = decodeSensorStatusConfig(realTimeData.etcTps2SensorStatus, realTimeData.etcTps2ConfigStatus)
                    Else
                        tps2InfoText.Text = "Not Enabled"
                    End If
                End If
                Call updateInfoText()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns a status byte and a config byte into one indented line per recognised set bit, under a
    ''' 'Status:' heading. With status &amp;H06, for example, the lines are A and B out of range
    ''' high. Bits without a message add no line. For a super user the heading also carries both
    ''' bytes through hex1.
    ''' </summary>
    Private Function decodeSensorStatusConfig(ByVal status As Byte, ByVal config As Byte) As String
        Dim temp As String = "", temp1 As String
        If (status And ETC_SENSOR_BOUNDS_BIT) <> 0 Then
            temp &= "  Sensors Not Within 5% of Each Other" + vbNewLine
        End If
        If (status And ETC_SENSOR_HIGH_A_BIT) <> 0 Then
            temp &= "  A - Out of Range High" + vbNewLine
        End If
        If (status And ETC_SENSOR_HIGH_B_BIT) <> 0 Then
            temp &= "  B - Out of Range High" + vbNewLine
        End If
        If (status And ETC_SENSOR_LOW_A_BIT) <> 0 Then
            temp &= "  A - Out of Range Low" + vbNewLine
        End If
        If (status And ETC_SENSOR_LOW_B_BIT) <> 0 Then
            temp &= "  B - Out of Range Low" + vbNewLine
        End If

        If (config And ETC_SENSOR_RANGE_A_BIT) <> 0 Then
            temp &= "  A - Difference Between Max and Min less that 2.5v" + vbNewLine
        End If
        If (config And ETC_SENSOR_RANGE_B_BIT) <> 0 Then
            temp &= "  B - Difference Between Max and Min less then 2.5v" + vbNewLine
        End If
        If (config And ETC_SENSOR_SLOPE_BIT) <> 0 Then
            temp &= "  Slope between Sensors the same" + vbNewLine
        End If

        If superUserFlag Then
            temp1 = hex1(status) + " " + hex1(config)
        Else
            temp1 = ""
        End If
        ' An empty body means no recognised bit was set, so the body becomes '  OK'.
        If temp = "" Then
            temp = "Status:" + temp1 + vbNewLine + "  OK" + vbNewLine
        Else
            temp = "Status:" + temp1 + vbNewLine + temp
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Returns hex1 of the byte alone; decodeSensorStatus below does the same.
    ''' </summary>
    Private Function decodeSensorConfig(ByVal status As Byte) As String
        Dim temp As String = ""

        temp = hex1(status)

        Return temp
    End Function

    Private Function decodeSensorStatus(ByVal status As Byte) As String
        Dim temp As String = ""

        temp = hex1(status)

        Return temp
    End Function

    Private Sub moveTab()

    End Sub
    ''' <summary>
    ''' Resize events raised while setupFlag is True return at once, including the one raised by
    ''' SetupWindow's ClientSize change on first show.
    ''' </summary>
    Private Sub frmEtc_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If setupFlag = True Then Exit Sub
        moveTab()
    End Sub
    ''' <summary>
    ''' Lays out every control from fixed sizes, placing most of them relative to controls
    ''' positioned earlier, so the statement order carries the layout. It needs SetupFrame to have
    ''' run, and it reads the form's ClientSize, so its result depends on the current window size.
    ''' </summary>
    Public Sub moveWindow()
        Dim i As Integer, j As Integer
        enableCheckBox(0).Location = New Point(10, 10)
        enableCheckBox(1).Location = New Point(enableCheckBox(0).Right + 10, 10)

        dataGrid.Location = New Point(10, enableCheckBox(0).Bottom + 10)

        infoText.Location = New Point(10, dataGrid.Bottom + 10)
        infoText.Width = dataGrid.Width
        ' infoText fills the space under dataGrid down to 10 px above the client bottom.
        infoText.Height = Me.ClientSize.Height - dataGrid.Bottom - 20
        moveTab()

        ' The tab control starts 200 px right of dataGrid, leaving a column for the mode buttons
        ' and the 180-px trackbars placed at dataGrid.Right + 10.
        etcTabControl.Location = New Point(dataGrid.Right + 200, 10)
        etcTabControl.Height = Me.ClientSize.Height - 20
        etcTabControl.Width = Me.ClientSize.Width - dataGrid.Width - 30

        Dim w2 As Integer = 250, h2 As Integer = 170
        For i = 0 To 3
            sensorFrame(i).Size = New Point(w2, h2)
        Next
        sensorFrame(0).Location = New Point(10, 10)
        sensorFrame(1).Location = New Point(sensorFrame(0).Left, sensorFrame(0).Bottom + 10)
        sensorFrame(2).Location = New Point(10, 10)
        sensorFrame(3).Location = New Point(sensorFrame(2).Left, sensorFrame(2).Bottom + 10)

        Dim w1 As Integer
        ' Right-aligns each combo 10 px inside its frame: with a 250-px frame, w1 is 240 minus the
        ' combo width.
        w1 = sensorFrame(0).Width - sensorCombo(0).Width - 10
        For i = 0 To UBound(sensorCombo)
            sensorComboLabel(i).Location = New Point(10, 20)
            sensorCombo(i).Location = New Point(w1, 18)
        Next

        j = 0
        ' i runs 0, 4, 8, 12, one pass per sensor frame j, stacking the four value labels under
        ' the type label and ending with the filter row.
        For i = 0 To 12 Step 4
            sensorLabel(i).Location = New Point(10, sensorComboLabel(j).Bottom + 10)
            sensorLabel(i + 1).Location = New Point(10, sensorLabel(i).Bottom + 10)
            sensorLabel(i + 2).Location = New Point(10, sensorLabel(i + 1).Bottom + 10)
            sensorLabel(i + 3).Location = New Point(10, sensorLabel(i + 2).Bottom + 10)

            sensorFilterLabel(j).Location = New Point(10, sensorLabel(i + 3).Bottom + 10)
            sensorFilterCombo(j).Location = New Point(w1, sensorFilterLabel(j).Top)

            j = j + 1
        Next

        w1 = sensorFrame(0).Width - sensorText(0).Width - 10
        For i = 0 To UBound(sensorText)
            sensorText(i).Location = New Point(w1, sensorLabel(i).Top - 2)
        Next

        tps1SensorGrid.Location = New Point(sensorFrame(0).Right + 10, sensorFrame(0).Top)
        tps2SensorGrid.Location = New Point(sensorFrame(2).Right + 10, sensorFrame(2).Top)

        ' ---------------------------------------------------

        modeRadioButton(0).Location = New Point(dataGrid.Right + 10, 50)
        modeRadioButton(1).Location = New Point(modeRadioButton(0).Left, modeRadioButton(0).Bottom + 10)
        myTrackBarLabel(0).Location = New Point(modeRadioButton(0).Left, modeRadioButton(1).Bottom + 20)
        myTrackBar(0).Location = New Point(modeRadioButton(0).Left, myTrackBarLabel(0).Bottom + 10)

        myTrackBarLabel(1).Location = New Point(modeRadioButton(0).Left, myTrackBar(0).Bottom + 50)
        myTrackBar(1).Location = New Point(modeRadioButton(0).Left, myTrackBarLabel(1).Bottom + 10)

        ' calFrame is 600 by 225, and its three 60-px frames start at tops 20, 90 and 160, so the
        ' last ends at 220, inside that height.
        calFrame.Location = New Point(10, 20)
        calFrame.Size = New Point(600, 225)
        For i = 0 To UBound(frame)
            frame(i).Size = New Point(calFrame.Width - 20, 60)
        Next
        frame(0).Location = New Point(10, 20)
        frame(1).Location = New Point(frame(0).Left, frame(0).Bottom + 10)
        frame(2).Location = New Point(frame(0).Left, frame(1).Bottom + 10)

        '------------------------------------

        For i = 0 To 1
            ppsFrame(i).Size = New Point(w2, h2)
        Next
        ppsFrame(0).Location = New Point(10, 10)
        ppsFrame(1).Location = New Point(10, sensorFrame(0).Bottom + 10)

        w1 = ppsFrame(0).Width - ppsCombo(0).Width - 10
        For i = 0 To UBound(ppsCombo)
            ppsComboLabel(i).Location = New Point(10, 20)
            ppsCombo(i).Location = New Point(w1, 18)
        Next

        j = 0
        For i = 0 To 6 Step 4
            ppsLabel(i).Location = New Point(10, ppsComboLabel(j).Bottom + 10)
            ppsLabel(i + 1).Location = New Point(10, ppsLabel(i).Bottom + 10)
            ppsLabel(i + 2).Location = New Point(10, ppsLabel(i + 1).Bottom + 10)
            ppsLabel(i + 3).Location = New Point(10, ppsLabel(i + 2).Bottom + 10)

            ppsFilterLabel(j).Location = New Point(10, ppsLabel(i + 3).Bottom + 10)
            ppsFilterCombo(j).Location = New Point(w1, ppsFilterLabel(j).Top)

            j = j + 1
        Next

        w1 = ppsFrame(0).Width - ppsText(0).Width - 10
        For i = 0 To UBound(ppsText)
            ppsText(i).Location = New Point(w1, ppsLabel(i).Top - 2)
        Next
        ppsSensorGrid.Location = New Point(ppsFrame(0).Right + 10, ppsFrame(0).Top)

        ppsInfoText.Location = New Point(ppsFrame(0).Right + 10, ppsFrame(1).Top)
        ppsInfoText.Width = ppsSensorGrid.Width
        ppsInfoText.Height = ppsFrame(1).Height

        tps1InfoText.Location = New Point(sensorFrame(0).Right + 10, sensorFrame(1).Top)
        tps1InfoText.Width = tps1SensorGrid.Width
        tps1InfoText.Height = sensorFrame(1).Height

        tps2InfoText.Location = New Point(sensorFrame(0).Right + 10, sensorFrame(1).Top)
        tps2InfoText.Width = tps1SensorGrid.Width
        tps2InfoText.Height = sensorFrame(1).Height

        ' Gain boxes are right-aligned 10 px inside the 200-px frame, each raised by
        ' LabelToTextBoxOffset relative to its label.
        controlFrame.Size = New Point(200, 100)
        controlLabel(0).Location = New Point(10, 20)
        For i = 1 To UBound(controlLabel)
            controlLabel(i).Location = New Point(10, controlLabel(i - 1).Bottom + 10)
        Next
        For i = 0 To UBound(controlText)
            controlText(i).Location = New Point(controlFrame.Width - controlText(0).Width - 10, controlLabel(i).Top - LabelToTextBoxOffset)
        Next

        ' The button matches controlFrame's 200-px width and sits to the right of infoText at its
        ' top.
        disableButton.Size = New Point(controlFrame.Width, 50)
        disableButton.Location = New Point(infoText.Right + 10, infoText.Top)

        ' afFrame and controlFrame sit side by side under calFrame, so setupAutoFill has to have
        ' built afFrame before this runs.
        afFrame.Location = New Point(calFrame.Left, calFrame.Bottom + 10)
        controlFrame.Location = New Point(afFrame.Right + 10, calFrame.Bottom + 10)

    End Sub
    ''' <summary>
    ''' Copies engineData into every editable control. It runs at setup and after each accepted
    ''' edit. Setting checkboxes, combos and radio buttons raises their change events, but those
    ''' handlers compare the new value with engineData, which these values came from, so an
    ''' unchanged value sends nothing.
    ''' </summary>
    Private Sub loadData()
        Dim v1 As Integer, v2 As Integer, temp1 As Byte, k As Integer
        Dim state As Boolean
        If engineData.etcEnable(0) = 0 Then
            enableCheckBox(0).Checked = False
        Else
            enableCheckBox(0).Checked = True
        End If

        If engineData.etcEnable(1) = 0 Then
            enableCheckBox(1).Checked = False
        Else
            enableCheckBox(1).Checked = True
        End If

        myTrackBar(0).Value = engineData.etcOpenLoopVoltage(0)
        myTrackBar(1).Value = engineData.etcOpenLoopVoltage(1)

        If engineData.etcMode = 0 Then
            modeRadioButton(0).Checked = True
        Else
            modeRadioButton(1).Checked = True
        End If

        ' v2 is the first of the four boxes for sensor v1. Analog sensors show volts in F2, PWM
        ' sensors show percent in F1, and an undefined type hides the four boxes and the filter
        ' row.
        v2 = 0
        For v1 = 0 To 3
            temp1 = engineData.etcTpsType(v1)
            If temp1 = ETC_SENSOR_TYPE_ANALOG Then
                sensorText(v2).myValue = EcuUnitsToVolts(engineData.etcTps0Percent(v1))
                sensorText(v2 + 1).myValue = EcuUnitsToVolts(engineData.etcTps100Percent(v1))
                sensorText(v2 + 2).myValue = EcuUnitsToVolts(engineData.etcTpsLowRange(v1))
                sensorText(v2 + 3).myValue = EcuUnitsToVolts(engineData.etcTpsHighRange(v1))
                sensorText(v2).myFormat = "F2"
                sensorText(v2 + 1).myFormat = "F2"
                sensorText(v2 + 2).myFormat = "F2"
                sensorText(v2 + 3).myFormat = "F2"
                state = True

            ElseIf temp1 = ETC_SENSOR_TYPE_PWM Then
                sensorText(v2).myValue = EcuUnitsToPercent(engineData.etcTps0Percent(v1))
                sensorText(v2 + 1).myValue = EcuUnitsToPercent(engineData.etcTps100Percent(v1))
                sensorText(v2 + 2).myValue = EcuUnitsToPercent(engineData.etcTpsLowRange(v1))
                sensorText(v2 + 3).myValue = EcuUnitsToPercent(engineData.etcTpsHighRange(v1))
                sensorText(v2).myFormat = "F1"
                sensorText(v2 + 1).myFormat = "F1"
                sensorText(v2 + 2).myFormat = "F1"
                sensorText(v2 + 3).myFormat = "F1"
                state = True
            ElseIf temp1 = ETC_SENSOR_TYPE_NOT_DEFINED Then
                state = False
            End If
            For k = v2 To v2 + 3
                sensorText(k).Visible = state
                sensorLabel(k).Visible = state
            Next
            sensorFilterLabel(v1).Visible = state
            sensorFilterCombo(v1).Visible = state
            v2 += 4

        Next
        ' Text is rebuilt from myValue with each box's current format only after every sensor's
        ' type has been processed.
        For v1 = 0 To UBound(sensorText)
            sensorText(v1).Text = sensorText(v1).myValue.ToString(sensorText(v1).myFormat)
        Next
        For v1 = 0 To UBound(sensorCombo)
            sensorCombo(v1).SelectedIndex = engineData.etcTpsType(v1)
            sensorFilterCombo(v1).SelectedIndex = engineData.etcTpsFilterType(v1)
        Next

        v2 = 0
        For v1 = 0 To 1
            temp1 = engineData.etcPpsType(v1)
            If temp1 = ETC_SENSOR_TYPE_ANALOG Then
                ppsText(v2).myValue = EcuUnitsToVolts(engineData.etcPps0Percent(v1))
                ppsText(v2 + 1).myValue = EcuUnitsToVolts(engineData.etcPps100Percent(v1))
                ppsText(v2 + 2).myValue = EcuUnitsToVolts(engineData.etcPpsLowRange(v1))
                ppsText(v2 + 3).myValue = EcuUnitsToVolts(engineData.etcPpsHighRange(v1))
                ppsText(v2).myFormat = "F2"
                ppsText(v2 + 1).myFormat = "F2"
                ppsText(v2 + 2).myFormat = "F2"
                ppsText(v2 + 3).myFormat = "F2"
                state = True

            ElseIf temp1 = ETC_SENSOR_TYPE_PWM Then
                ppsText(v2).myValue = EcuUnitsToPercent(engineData.etcPps0Percent(v1))
                ppsText(v2 + 1).myValue = EcuUnitsToPercent(engineData.etcPps100Percent(v1))
                ppsText(v2 + 2).myValue = EcuUnitsToPercent(engineData.etcPpsLowRange(v1))
                ppsText(v2 + 3).myValue = EcuUnitsToPercent(engineData.etcPpsHighRange(v1))
                ppsText(v2).myFormat = "F1"
                ppsText(v2 + 1).myFormat = "F1"
                ppsText(v2 + 2).myFormat = "F1"
                ppsText(v2 + 3).myFormat = "F1"
                state = True
            ElseIf temp1 = ETC_SENSOR_TYPE_NOT_DEFINED Then
                state = False
            End If
            For k = v2 To v2 + 3
                ppsText(k).Visible = state
                ppsLabel(k).Visible = state
            Next
            ppsFilterLabel(v1).Visible = state
            ppsFilterCombo(v1).Visible = state
            v2 += 4

        Next
        For v1 = 0 To UBound(ppsText)
            ppsText(v1).Text = ppsText(v1).myValue.ToString(ppsText(v1).myFormat)
        Next
        For v1 = 0 To UBound(ppsCombo)
            ppsCombo(v1).SelectedIndex = engineData.etcPpsType(v1)
            ppsFilterCombo(v1).SelectedIndex = engineData.etcPpsFilterType(v1)
        Next

        ' The loop bounds come from the PPS array, and all three arrays fill column v1 of row 0 in
        ' their grids, so each array needs as many points as the grids have columns.
        For v1 = 0 To UBound(engineData.etcPpsSetpointArray)
            myGrid(MY_GRID_PPS).Item(v1, 0).Value = EcuUnitsToPwm(engineData.etcPpsSetpointArray(v1)).ToString("F1")
            myGrid(MY_GRID_TPS_PRI).Item(v1, 0).Value = EcuUnitsToPwm(engineData.etcTpsPrimarySetpointArray(v1)).ToString("F1")
            myGrid(MY_GRID_TPS_SEC).Item(v1, 0).Value = EcuUnitsToPwm(engineData.etcTpsSecondarySetpointArray(v1)).ToString("F1")
        Next

        ' Gains are stored as whole numbers and displayed in F0.
        controlText(0).myValue = engineData.etcGainP
        controlText(1).myValue = engineData.etcGainI
        For v1 = 0 To UBound(controlText)
            controlText(v1).Text = controlText(v1).myValue.ToString(controlText(v1).myFormat)
        Next

        Call updateSensorLabels()
        Call updatePpsLabels()

    End Sub
    ''' <summary>
    ''' Sets the four captions of each TPS sensor from its type: k1 steps by 4 through the labels
    ''' and k2 by 1 through the sensors. Undefined types get empty captions, analog types get
    ''' voltage captions and PWM types get duty-cycle captions.
    ''' </summary>
    Private Sub updateSensorLabels()

        Dim i As Integer, k1 As Integer, k2 As Integer, temp As Byte

        k1 = 0
        k2 = 0
        For i = 0 To 3
            temp = engineData.etcTpsType(k2)
            If temp = ETC_SENSOR_TYPE_NOT_DEFINED Then
                sensorLabel(k1).Text = ""
                sensorLabel(k1 + 1).Text = ""
                sensorLabel(k1 + 2).Text = ""
                sensorLabel(k1 + 3).Text = ""
            ElseIf temp = ETC_SENSOR_TYPE_ANALOG Then
                sensorLabel(k1).Text = "0% Pedal Voltage"
                sensorLabel(k1 + 1).Text = "100% Pedal Voltage"
                sensorLabel(k1 + 2).Text = "Low Out Of Range Limit (V)"
                sensorLabel(k1 + 3).Text = "High Out Of Range Limit (V)"

            ElseIf temp = ETC_SENSOR_TYPE_PWM Then
                sensorLabel(k1).Text = "0% Pedal Duty Cycle"
                sensorLabel(k1 + 1).Text = "100% Pedal Duty Cycle"
                sensorLabel(k1 + 2).Text = "Low Out of Range Duty Cycle"
                sensorLabel(k1 + 3).Text = "High Out of Range Duty Cycle"

            End If
            k1 += 4
            k2 += 1

        Next

    End Sub
    ''' <summary>
    ''' Pedal counterpart of updateSensorLabels, covering two sensors and eight labels.
    ''' </summary>
    Private Sub updatePpsLabels()

        Dim i As Integer, k1 As Integer, k2 As Integer, temp As Byte

        k1 = 0
        k2 = 0
        For i = 0 To 1
            temp = engineData.etcPpsType(k2)
            If temp = ETC_SENSOR_TYPE_NOT_DEFINED Then
                ppsLabel(k1).Text = ""
                ppsLabel(k1 + 1).Text = ""
                ppsLabel(k1 + 2).Text = ""
                ppsLabel(k1 + 3).Text = ""
            ElseIf temp = ETC_SENSOR_TYPE_ANALOG Then
                ppsLabel(k1).Text = "0% Pedal Voltage"
                ppsLabel(k1 + 1).Text = "100% Pedal Voltage"
                ppsLabel(k1 + 2).Text = "Low Out Of Range Limit (V)"
                ppsLabel(k1 + 3).Text = "High Out Of Range Limit (V)"
            ElseIf temp = ETC_SENSOR_TYPE_PWM Then
                ppsLabel(k1).Text = "0% Pedal Duty Cycle"
                ppsLabel(k1 + 1).Text = "100% Pedal Duty Cycle"
                ppsLabel(k1 + 2).Text = "Low Out of Range Duty Cycle"
                ppsLabel(k1 + 3).Text = "High Out of Range Duty Cycle"

            End If
            k1 += 4
            k2 += 1

        Next


    End Sub
    ''' <summary>
    ''' Leaving the form returns the button to the state in which error checks are enabled.
    ''' </summary>
    Private Sub frmEtc_Leave(ByVal sender As Object, ByVal e As EventArgs) _
    Handles Me.Leave

        disableState = False
        setupDisableButton()
    End Sub
    ''' <summary>
    ''' Sets the button's colour and text from disableState and calls ResetEventCounters with 8 when
    ''' it is False or 7 when it is True. SetupWindow also runs this, so reopening the form repeats
    ''' the call for the current state.
    ''' </summary>
    Private Sub setupDisableButton()
        If disableState = False Then
            frmEthernet.ResetEventCounters(8)
            disableButton.BackColor = Color.LimeGreen
            disableButton.Text = "Click to disable error checks." + vbNewLine + "This can be helpful when tuning the controller."
        Else
            frmEthernet.ResetEventCounters(7)
            disableButton.BackColor = Color.Yellow
            disableButton.Text = "Click to enable error checks."
        End If

    End Sub
    ''' <summary>
    ''' Toggles disableState; the click is ignored until setup finishes.
    ''' </summary>
    Private Sub disableButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If setupFlag = True Then Exit Sub
        disableState = Not disableState
        setupDisableButton()
    End Sub
    ''' <summary>
    ''' Maps the checkbox to 1 or 0 and sends block 0 only when that differs from
    ''' engineData.etcEnable. It then runs setupEnable to recolour the setpoint grids and show or
    ''' hide the channel's rows.
    ''' </summary>
    Private Sub enableCheckBoxCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = CType(CType(sender, CheckBox).Tag, Integer)
        Dim temp As Byte
        If setupFlag Then Exit Sub
        If enableCheckBox(index).Checked Then
            temp = 1
        Else
            temp = 0
        End If
        If engineData.etcEnable(index) <> temp Then
            engineData.etcEnable(index) = temp
            frmEthernet.WriteEtc(0)
            setupEnable()
        End If

    End Sub
    ''' <summary>
    ''' The type of sensor k goes out in block 2 + 2k (2, 4, 6 or 8), the same block its 0% and 100%
    ''' points use. loadData then reformats that sensor's boxes: the stored ECU units do not change,
    ''' but they are shown in the new type's units.
    ''' </summary>
    Private Sub sensorComboSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer
        Dim temp As Integer
        If setupFlag Then Exit Sub
        index = CType(CType(sender, MyComboBox).Tag, Integer)
        temp = sensorCombo(index).SelectedIndex
        If temp <> engineData.etcTpsType(index) Then
            engineData.etcTpsType(index) = temp
            Select Case index
                Case 0
                    frmEthernet.WriteEtc(2)
                Case 1
                    frmEthernet.WriteEtc(4)
                Case 2
                    frmEthernet.WriteEtc(6)
                Case 3
                    frmEthernet.WriteEtc(8)
            End Select
            loadData()
        End If

    End Sub
    ''' <summary>
    ''' The filter type of sensor k goes in block 3 + 2k, which it shares with that sensor's range
    ''' limits.
    ''' </summary>
    Private Sub sensorFilterComboSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer
        Dim temp As Integer
        If setupFlag Then Exit Sub
        index = CType(CType(sender, MyComboBox).Tag, Integer)
        temp = sensorFilterCombo(index).SelectedIndex
        If temp <> engineData.etcTpsFilterType(index) Then
            engineData.etcTpsFilterType(index) = temp
            Select Case index
                Case 0
                    frmEthernet.WriteEtc(3)
                Case 1
                    frmEthernet.WriteEtc(5)
                Case 2
                    frmEthernet.WriteEtc(7)
                Case 3
                    frmEthernet.WriteEtc(9)
            End Select
            loadData()
        End If

    End Sub
    ''' <summary>
    ''' Converts the box to ECU units according to the owning sensor's type: PWM through
    ''' tpsToEcuUnits (42.5 becomes 425), others through VoltsToEcuUnits. It then sends block 2 +
    ''' 2(i \ 4) + (i Mod 4) \ 2, so box 14, the low limit of sensor 3, goes in block 9. A value is
    ''' stored, sent and reloaded only when it changed.
    ''' </summary>
    Private Sub sensorTextLostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer, j As Integer, temp As Short
        Dim state As Boolean = False
        Dim temp1 As Single, t As MyTextBox
        If setupFlag Then Exit Sub
        t = CType(sender, MyTextBox)
        i = t.Tag
        temp1 = sensorText(i).SingleValue
        j = i \ 4
        If engineData.etcTpsType(j) = ETC_SENSOR_TYPE_PWM Then
            temp = tpsToEcuUnits(temp1)
        Else
            temp = VoltsToEcuUnits(temp1, 5)
        End If
        Select Case i
            Case 0
                If temp <> engineData.etcTps0Percent(0) Then
                    engineData.etcTps0Percent(0) = temp
                    frmEthernet.WriteEtc(2)
                    state = True
                End If
            Case 1
                If temp <> engineData.etcTps100Percent(0) Then
                    engineData.etcTps100Percent(0) = temp
                    frmEthernet.WriteEtc(2)
                    state = True
                End If
            Case 2
                If temp <> engineData.etcTpsLowRange(0) Then
                    engineData.etcTpsLowRange(0) = temp
                    frmEthernet.WriteEtc(3)
                    state = True
                End If
            Case 3
                If temp <> engineData.etcTpsHighRange(0) Then
                    engineData.etcTpsHighRange(0) = temp
                    frmEthernet.WriteEtc(3)
                    state = True
                End If
            Case 4
                If temp <> engineData.etcTps0Percent(1) Then
                    engineData.etcTps0Percent(1) = temp
                    frmEthernet.WriteEtc(4)
                    state = True
                End If
            Case 5
                If temp <> engineData.etcTps100Percent(1) Then
                    engineData.etcTps100Percent(1) = temp
                    frmEthernet.WriteEtc(4)
                    state = True
                End If
            Case 6
                If temp <> engineData.etcTpsLowRange(1) Then
                    engineData.etcTpsLowRange(1) = temp
                    frmEthernet.WriteEtc(5)
                    state = True
                End If
            Case 7
                If temp <> engineData.etcTpsHighRange(1) Then
                    engineData.etcTpsHighRange(1) = temp
                    frmEthernet.WriteEtc(5)
                    state = True
                End If
            Case 8
                If temp <> engineData.etcTps0Percent(2) Then
                    engineData.etcTps0Percent(2) = temp
                    frmEthernet.WriteEtc(6)
                    state = True
                End If
            Case 9
                If temp <> engineData.etcTps100Percent(2) Then
                    engineData.etcTps100Percent(2) = temp
                    frmEthernet.WriteEtc(6)
                    state = True
                End If
            Case 10
                If temp <> engineData.etcTpsLowRange(2) Then
                    engineData.etcTpsLowRange(2) = temp
                    frmEthernet.WriteEtc(7)
                    state = True
                End If
            Case 11
                If temp <> engineData.etcTpsHighRange(2) Then
                    engineData.etcTpsHighRange(2) = temp
                    frmEthernet.WriteEtc(7)
                    state = True
                End If
            Case 12
                If temp <> engineData.etcTps0Percent(3) Then
                    engineData.etcTps0Percent(3) = temp
                    frmEthernet.WriteEtc(8)
                    state = True
                End If
            Case 13
                If temp <> engineData.etcTps100Percent(3) Then
                    engineData.etcTps100Percent(3) = temp
                    frmEthernet.WriteEtc(8)
                    state = True
                End If
            Case 14
                If temp <> engineData.etcTpsLowRange(3) Then
                    engineData.etcTpsLowRange(3) = temp
                    frmEthernet.WriteEtc(9)
                    state = True
                End If
            Case 15
                If temp <> engineData.etcTpsHighRange(3) Then
                    engineData.etcTpsHighRange(3) = temp
                    frmEthernet.WriteEtc(9)
                    state = True
                End If

            Case Else
                MsgBox("sensorTextLostFocus " + CStr(i))

        End Select
        ' Reloading rebuilds the boxes from the stored units, so the entry is redisplayed as
        ' rounded by the unit conversion.
        If state Then Call loadData()
    End Sub
    ''' <summary>
    ''' Finds the smallest rectangle around all selected cells; for example, cells in columns 5, 2
    ''' and 3 of row 0 give columns 2 to 5 and rows 0 to 0. With nothing selected, the previous
    ''' bounds are kept. The parameter shadows the myGrid field.
    ''' </summary>
    Private Sub FindMaxMinSelectedRegion(ByVal myGrid As simpleGrid)
        Dim temp As Integer, k1 As Integer, j As Integer, k As Integer
        temp = myGrid.GetCellCount(DataGridViewElementStates.Selected)
        If temp <> 0 Then
            selectedRowMax = myGrid.SelectedCells(0).RowIndex
            selectedRowMin = myGrid.SelectedCells(0).RowIndex
            selectedColMax = myGrid.SelectedCells(0).ColumnIndex
            selectedColMin = myGrid.SelectedCells(0).ColumnIndex
            If temp >= 2 Then
                For k = 1 To temp - 1
                    k1 = myGrid.SelectedCells(k).RowIndex
                    j = myGrid.SelectedCells(k).ColumnIndex
                    If selectedRowMax < k1 Then selectedRowMax = k1
                    If selectedRowMin > k1 Then selectedRowMin = k1
                    If selectedColMax < j Then selectedColMax = j
                    If selectedColMin > j Then selectedColMin = j
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' CShort rounds the value to a whole number, with halves going to even (2.5 becomes 2).
    ''' Changes go into engineData, are sent in block 1, and the boxes reload.
    ''' </summary>
    Private Sub controlTextLostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer, temp As Short
        Dim state As Boolean = False
        Dim temp1 As Single, t As MyTextBox
        If setupFlag Then Exit Sub
        t = CType(sender, MyTextBox)
        i = t.Tag
        temp1 = controlText(i).SingleValue
        temp = CShort(temp1)
        Select Case i
            Case 0
                If temp <> engineData.etcGainP Then
                    engineData.etcGainP = temp
                    frmEthernet.WriteEtc(1)
                    state = True
                End If
            Case 1
                If temp <> engineData.etcGainI Then
                    engineData.etcGainI = temp
                    frmEthernet.WriteEtc(1)
                    state = True
                End If
            Case Else
                MsgBox("unknow index " + CStr(i))

        End Select
        If state Then Call loadData()
    End Sub
    Private Function tpsToEcuUnits(ByVal percent As Single) As Short
        ' Capping at -1500..1500 keeps the result within -15000..15000, in Short range.
        If percent > 1500 Then percent = 1500
        If percent < -1500 Then percent = -1500
        ' Scales by 10, so 42.5 becomes 425; converting the Single product to Short rounds any
        ' fraction that is left.
        Return percent * 10
    End Function
    ''' <summary>
    ''' Inverse scaling: 425 units give 42.5.
    ''' </summary>
    Private Function ecuUnitsToTps(ByVal percent As Short) As Single
        Return percent / 10.0
    End Function
    Private Sub menuSmooth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
       Handles menuSmooth.Click
        Call smooth()
    End Sub
    ''' <summary>
    ''' Hands Ctrl+H to Interpolate, since Mono passes no shortcut to a context menu that is closed.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Compares the whole key combination; returning True marks the key as handled so the base
        ' class does not process it.
        If keyData = menuSmooth.ShortcutKeys Then
            menuSmooth.PerformClick()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' With a grid focused, smooths row 0 between the leftmost and rightmost selected columns and
    ''' sends that grid's two blocks. loadData runs in either case and redraws every grid from
    ''' engineData.
    ''' </summary>
    Private Sub smooth()
        Select Case gridWithFocus
            Case MY_GRID_NONE
                frmMain.myMsgBox("No Grid Selected!", myMsgBoxType.Critical)
            Case Else
                Call FindMaxMinSelectedRegion(myGrid(gridWithFocus))

                Call SmoothRow(0, selectedColMin, selectedColMax, myGrid(gridWithFocus))
                writeEtcArrays(gridWithFocus)
        End Select
        loadData()
    End Sub
    ''' <summary>
    ''' Linear interpolation between the two end cells as read from the grid: columns 2 and 6
    ''' holding 20 and 40 give a step of 5 and the values 20, 25, 30, 35 and 40. When both ends are
    ''' the same column, j is 0 and nothing changes. Values are stored through adjustArray under
    ''' gridWithFocus, without the increasing check.
    ''' </summary>
    Private Sub SmoothRow(ByVal row As Integer, ByVal colMin As Integer, ByVal colMax As Integer, ByVal myGrid As simpleGrid)
        Dim i As Integer, j As Integer, incre As Single, max As Single, min As Single, temp As Single
        j = colMax - colMin
        If j Then
            max = myGrid.Item(colMax, row).Value
            min = myGrid.Item(colMin, row).Value
            incre = (max - min) / j
            For i = colMin To colMax
                temp = min + incre * (i - colMin)
                adjustArray(temp, i, row, gridWithFocus)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws each tab caption centred, in bold when its state equals Selected and in regular weight
    ''' otherwise. Nothing is drawn while setupFlag is True, and the fonts and string format created
    ''' for each call are disposed here.
    ''' </summary>
    Private Sub etcTab_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles etcTabControl.DrawItem
        ' Get a reference to the tab control.
        If setupFlag = True Then Exit Sub
        Dim tabControl As TabControl = DirectCast(sender, TabControl)

        ' Create string formatting options.
        Dim stringFormat As New StringFormat()
        stringFormat.Alignment = StringAlignment.Center
        stringFormat.LineAlignment = StringAlignment.Center

        ' Get the tab name.
        Dim tabName As String = tabControl.TabPages(e.Index).Text

        ' Get the tab header bounds.
        Dim tabBounds As New Rectangle(e.Bounds.Left, e.Bounds.Top, e.Bounds.Width, e.Bounds.Height)

        ' Select the font to use.
        If e.State = DrawItemState.Selected Then
            Dim font As New Font(tabControl.Font, FontStyle.Bold)
            e.Graphics.DrawString(tabName, font,
                Brushes.Black, tabBounds, stringFormat)
            font.Dispose()
        Else
            Dim font As New Font(tabControl.Font, FontStyle.Regular)
            e.Graphics.DrawString(tabName, font,
                Brushes.Black, tabBounds, stringFormat)
            font.Dispose()
        End If
        stringFormat.Dispose()
    End Sub
    ''' <summary>
    ''' Colours the three setpoint grids: PPS in the axis colours and TPS in the grid colours while
    ''' either channel is enabled, otherwise all three in DISABLE_COLOR with black text. It sets
    ''' 50-px columns and sizes each grid to its cells (50 × 11 + 4 = 554 px wide), then applies the
    ''' mode rules to the trackbars again.
    ''' </summary>
    Private Sub setupEnable()
        System.Diagnostics.Debug.Print("setupEnable")
        Dim i As Integer, j As Integer, k As Integer, enableFlag As Boolean, fColor As Color, bColor As Color
        For k = 0 To UBound(myGrid)

            If engineData.etcEnable(0) > 0 Or engineData.etcEnable(1) > 0 Then
                If k = MY_GRID_PPS Then
                    fColor = axisForeColor
                    bColor = axisBackColor
                Else
                    fColor = gridForeColor
                    bColor = gridBackColor
                End If
            Else
                fColor = Color.Black
                bColor = DISABLE_COLOR

            End If

            With myGrid(k)
                .ScrollBars = ScrollBars.None
                .Visible = True

                For j = 0 To .ColumnCount - 1
                    .Columns(j).Width = 50
                    For i = 0 To .RowCount - 1
                        .Item(j, i).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .Item(j, i).Style.Format = "F1"
                        .Item(j, i).Style.BackColor = bColor
                        .Item(j, i).Style.ForeColor = fColor
                        .Item(j, i).Style.Font = New Font("Arial", fontSize8, FontStyle.Regular)
                    Next
                Next
                .Height = (.Rows(0).Height + 1) * .RowCount + 4
                .Width = .Columns(0).Width * .ColumnCount + 4
            End With
        Next
        ' Each channel's TPS and ETC rows show only while that channel is enabled.
        If engineData.etcEnable(0) > 0 Then
            enableFlag = True
        Else
            enableFlag = False
        End If
        dataGrid.Rows(DATA_ROW_TPS_1).Visible = enableFlag
        dataGrid.Rows(DATA_ROW_CONTROL_VALUE_1).Visible = enableFlag
        If engineData.etcEnable(1) > 0 Then
            enableFlag = True
        Else
            enableFlag = False
        End If
        dataGrid.Rows(DATA_ROW_TPS_2).Visible = enableFlag
        dataGrid.Rows(DATA_ROW_CONTROL_VALUE_2).Visible = enableFlag
        updateManualMode()
    End Sub
    ''' <summary>
    ''' Converts each bar's percent into a voltage for its caption: percent / 100 times the battery
    ''' reading when online, or times 12 when offline. At 50 % and 13.8 V the caption reads 6.9;
    ''' offline, -25 % reads -3.0.
    ''' </summary>
    Private Sub updateForm()
        Dim temp As Single, temp1 As Single
        If ecuOnline Then
            temp = realTimeData.battery.cal
        Else
            temp = 12
        End If
        temp1 = engineData.etcOpenLoopVoltage(0) / 100 * temp
        myTrackBarLabel(0).Text = "ETC #1 Manual Voltage: " + temp1.ToString("F1")
        temp1 = engineData.etcOpenLoopVoltage(1) / 100 * temp
        myTrackBarLabel(1).Text = "ETC #2 Manual Voltage: " + temp1.ToString("F1")
        If setupFlag = False Then
        End If
    End Sub
    ''' <summary>
    ''' Stores the sender's bar as its channel's voltage; one block 0 write carries both voltages.
    ''' Setting Value in code, as loadData does and updateManualMode does when zeroing a bar, also
    ''' raises this and writes once setup is done.
    ''' </summary>
    Private Sub myTrackBarValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = CType(sender, TrackBar).Tag
        engineData.etcOpenLoopVoltage(index) = myTrackBar(index).Value
        If setupFlag = False Then frmEthernet.WriteEtc(0)
        Call updateForm()

    End Sub
    Private Sub modeRadioButtonCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        updateManualMode()
    End Sub
    ''' <summary>
    ''' Mode 0 (manual) enables the bar of each enabled channel and zeroes and disables the others;
    ''' mode 1 disables and zeroes both bars. Zeroing a bar raises its ValueChanged, which stores 0.
    ''' If neither button is checked, flag stays False and temp stays 0, so the manual rules apply
    ''' and no mode write occurs; otherwise block 0 is sent only when etcMode changes.
    ''' </summary>
    Private Sub updateManualMode()
        Dim temp As Byte, flag As Boolean = False
        If modeRadioButton(0).Checked Then
            temp = 0
            flag = True
        End If
        If modeRadioButton(1).Checked Then
            temp = 1
            flag = True
        End If
        If temp = 0 Then
            If engineData.etcEnable(0) > 0 Then
                myTrackBar(0).Enabled = True
            Else
                myTrackBar(0).Enabled = False
                myTrackBar(0).Value = 0
            End If

            If engineData.etcEnable(1) > 0 Then
                myTrackBar(1).Enabled = True
            Else
                myTrackBar(1).Enabled = False
                myTrackBar(1).Value = 0

            End If
        Else
            myTrackBar(0).Enabled = False
            myTrackBar(1).Enabled = False
            myTrackBar(0).Value = 0
            myTrackBar(1).Value = 0
        End If


        If flag Then
            If engineData.etcMode <> temp Then
                engineData.etcMode = temp
                frmEthernet.WriteEtc(0)
            End If
        End If

    End Sub
#Region "tps pedal config"
    ''' <summary>
    ''' The pedal sensor type goes in block 10 for A and 12 for B. As with the TPS sensors, loadData
    ''' then shows the stored units in the new type's units.
    ''' </summary>
    Private Sub ppsComboSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer
        Dim temp As Integer
        If setupFlag Then Exit Sub
        index = CType(CType(sender, MyComboBox).Tag, Integer)
        temp = ppsCombo(index).SelectedIndex
        If temp <> engineData.etcPpsType(index) Then
            engineData.etcPpsType(index) = temp
            Select Case index
                Case 0
                    frmEthernet.WriteEtc(10)
                Case 1
                    frmEthernet.WriteEtc(12)
                Case Else
                    MsgBox("unknown pps " + CStr(index))
            End Select
            loadData()
        End If

    End Sub

    ''' <summary>
    ''' The pedal filter type goes in block 11 for A and 13 for B.
    ''' </summary>
    Private Sub ppsFilterComboSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer
        Dim temp As Integer
        If setupFlag Then Exit Sub
        index = CType(CType(sender, MyComboBox).Tag, Integer)
        temp = ppsFilterCombo(index).SelectedIndex
        If temp <> engineData.etcPpsFilterType(index) Then
            engineData.etcPpsFilterType(index) = temp
            Select Case index
                Case 0
                    frmEthernet.WriteEtc(11)
                Case 1
                    frmEthernet.WriteEtc(13)

                Case Else
                    MsgBox("unknown pps " + CStr(index))

            End Select
            loadData()
        End If

    End Sub

    ''' <summary>
    ''' Pedal version of sensorTextLostFocus: box i goes in block 10 + 2(i \ 4) + (i Mod 4) \ 2, so
    ''' box 6, the low limit of pedal B, goes in block 13. PWM entries are scaled by tpsToEcuUnits,
    ''' as for the TPS sensors.
    ''' </summary>
    Private Sub ppsTextLostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer, j As Integer, temp As Short
        Dim state As Boolean = False
        Dim temp1 As Single, t As MyTextBox
        If setupFlag Then Exit Sub
        t = CType(sender, MyTextBox)
        i = t.Tag
        temp1 = ppsText(i).SingleValue
        j = i \ 4
        If engineData.etcPpsType(j) = ETC_SENSOR_TYPE_PWM Then
            temp = tpsToEcuUnits(temp1)
        Else
            temp = VoltsToEcuUnits(temp1, 5)
        End If
        Select Case i
            Case 0
                If temp <> engineData.etcPps0Percent(0) Then
                    engineData.etcPps0Percent(0) = temp
                    frmEthernet.WriteEtc(10)
                    state = True
                End If
            Case 1
                If temp <> engineData.etcPps100Percent(0) Then
                    engineData.etcPps100Percent(0) = temp
                    frmEthernet.WriteEtc(10)
                    state = True
                End If
            Case 2
                If temp <> engineData.etcPpsLowRange(0) Then
                    engineData.etcPpsLowRange(0) = temp
                    frmEthernet.WriteEtc(11)
                    state = True
                End If
            Case 3
                If temp <> engineData.etcPpsHighRange(0) Then
                    engineData.etcPpsHighRange(0) = temp
                    frmEthernet.WriteEtc(11)
                    state = True
                End If
            Case 4
                If temp <> engineData.etcPps0Percent(1) Then
                    engineData.etcPps0Percent(1) = temp
                    frmEthernet.WriteEtc(12)
                    state = True
                End If
            Case 5
                If temp <> engineData.etcPps100Percent(1) Then
                    engineData.etcPps100Percent(1) = temp
                    frmEthernet.WriteEtc(12)
                    state = True
                End If
            Case 6
                If temp <> engineData.etcPpsLowRange(1) Then
                    engineData.etcPpsLowRange(1) = temp
                    frmEthernet.WriteEtc(13)
                    state = True
                End If
            Case 7
                If temp <> engineData.etcPpsHighRange(1) Then
                    engineData.etcPpsHighRange(1) = temp
                    frmEthernet.WriteEtc(13)
                    state = True
                End If

            Case Else
                MsgBox("ppsTextLostFocus " + CStr(i))

        End Select
        If state Then Call loadData()
    End Sub

#End Region
    ''' <summary>
    ''' Clears the selection in every setpoint grid except gridNumber, so only one grid shows
    ''' selected cells; with MY_GRID_NONE all three are cleared.
    ''' </summary>
    Private Sub updateSelectedGrid(ByVal gridNumber As Byte)
        Dim i As Integer
        For i = 0 To UBound(myGrid)
            If gridNumber <> i Then
                myGrid(i).ClearSelection()
            End If
        Next
    End Sub
    ''' <summary>
    ''' The grid's Tag, its index, is stored in the Byte gridWithFocus after the other grids have
    ''' been cleared.
    ''' </summary>
    Private Sub myGridGotFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Object = CType(sender, simpleGrid).Tag
        Call updateSelectedGrid(index)
        gridWithFocus = index
    End Sub
    ''' <summary>
    ''' Turns the edited cell white and records the selected region at edit start, because
    ''' myGridEndEdit applies the typed value across that region.
    ''' </summary>
    Private Sub myGridBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs)
        Dim index As Object = CType(sender, simpleGrid).Tag
        myGrid(index).Item(e.ColumnIndex, e.RowIndex).Style.BackColor = Color.White
        Call FindMaxMinSelectedRegion(myGrid(index))
    End Sub
    ''' <summary>
    ''' Restores the cell's colours, reads the typed value and writes it to every cell of the region
    ''' recorded at edit start, so selecting columns 3 to 5 and typing 50 sets all three to 50. A
    ''' value that does not convert to Single, such as plain text, falls back to the stored point,
    ''' and the cell is rewritten unchanged. Only the PPS grid gets the increasing check. The grid's
    ''' two blocks are then sent.
    ''' </summary>
    Private Sub myGridEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        Dim index As Object = CType(sender, simpleGrid).Tag, check As Boolean = False
        Dim temp As Single, i As Integer, j As Integer
        With myGrid(index)
            If index = MY_GRID_PPS Then

                .Item(e.ColumnIndex, e.RowIndex).Style.BackColor = axisBackColor
                .Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = axisForeColor
            Else
                .Item(e.ColumnIndex, e.RowIndex).Style.BackColor = gridBackColor
                .Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = gridForeColor
            End If
            Select Case index
                Case MY_GRID_PPS
                    check = True
                    Try
                        temp = .Item(e.ColumnIndex, e.RowIndex).Value
                    Catch
                        temp = EcuUnitsToPwm(engineData.etcPpsSetpointArray(e.ColumnIndex))
                    End Try

                Case MY_GRID_TPS_PRI
                    Try
                        temp = .Item(e.ColumnIndex, e.RowIndex).Value
                    Catch
                        temp = EcuUnitsToPwm(engineData.etcTpsPrimarySetpointArray(e.ColumnIndex))
                    End Try

                Case MY_GRID_TPS_SEC
                    Try
                        temp = .Item(e.ColumnIndex, e.RowIndex).Value
                    Catch
                        temp = EcuUnitsToPwm(engineData.etcTpsSecondarySetpointArray(e.ColumnIndex))
                    End Try

                Case Else
                    MsgBox("unknown")

            End Select
        End With
        For i = selectedRowMin To selectedRowMax
            For j = selectedColMin To selectedColMax
                adjustArray(temp, j, i, index, check)
            Next
        Next
        writeEtcArrays(index)
    End Sub
    ''' <summary>
    ''' Each setpoint array goes out as two blocks: primary TPS in 16 and 17, secondary TPS in 18
    ''' and 19, and PPS in 14 and 15.
    ''' </summary>
    Private Sub writeEtcArrays(ByVal index As Byte)
        Select Case index
            Case MY_GRID_TPS_PRI
                frmEthernet.WriteEtc(16)
                frmEthernet.WriteEtc(17)
            Case MY_GRID_TPS_SEC
                frmEthernet.WriteEtc(18)
                frmEthernet.WriteEtc(19)
            Case MY_GRID_PPS
                frmEthernet.WriteEtc(14)
                frmEthernet.WriteEtc(15)
            Case Else
                MsgBox("writeEtcArrays: Unknown Index " + CStr(index))
        End Select

    End Sub
    ''' <summary>
    ''' Clamps newValue to 0..100, converts it with PwmToEcuUnits, and stores the units both in the
    ''' array for index and in the grid cell. The cell is redisplayed from the units, so it shows
    ''' the rounded result. With the check on, the value has to lie strictly between its neighbours
    ''' in etcPpsSetpointArray: column 0 tests only the right neighbour and column 10 only the left.
    ''' With neighbours at 20 and 40, the value 30 is accepted and 45 is refused; a refusal shows a
    ''' message and reloads every control.
    ''' </summary>
    Private Sub adjustArray(ByVal newValue As Single, ByVal col As Integer, ByVal row As Integer, _
     ByVal index As Integer, Optional ByVal checkForIncreasingFlag As Boolean = False)
        Dim flag As Boolean, temp As Short
        If newValue > 100 Then newValue = 100
        If newValue < 0 Then newValue = 0
        temp = PwmToEcuUnits(newValue)
        System.Diagnostics.Debug.Print("row " + CStr(row) + " col " + CStr(col))
        If checkForIncreasingFlag Then
            flag = False
            Select Case col
                Case 0
                    If temp < engineData.etcPpsSetpointArray(col + 1) Then flag = True
                Case 10
                    If temp > engineData.etcPpsSetpointArray(col - 1) Then flag = True
                Case Else
                    If temp < engineData.etcPpsSetpointArray(col + 1) And temp > engineData.etcPpsSetpointArray(col - 1) Then flag = True
            End Select

        Else
            flag = True
        End If
        If flag Then

            Select Case index
                Case MY_GRID_PPS
                    engineData.etcPpsSetpointArray(col) = temp
                    myGrid(index)(col, row).Value = EcuUnitsToPwm(temp).ToString("F1")
                Case MY_GRID_TPS_PRI
                    engineData.etcTpsPrimarySetpointArray(col) = temp
                    myGrid(index)(col, row).Value = EcuUnitsToPwm(temp).ToString("F1")
                Case MY_GRID_TPS_SEC
                    engineData.etcTpsSecondarySetpointArray(col) = temp
                    myGrid(index)(col, row).Value = EcuUnitsToPwm(temp).ToString("F1")
                Case Else
                    MsgBox("unknown")
            End Select
        Else
            frmMain.myMsgBox("PPS axis must be increasing!", myMsgBoxType.Ok)
            Call loadData()
        End If
    End Sub

    ''' <summary>
    ''' Builds the Auto Fill frame: Max and Min boxes limited to 0..100 with defaults of 100.0 and
    ''' 0.0, and the PPS Percent button; the second button is created but hidden. Layout inside the
    ''' frame is set here rather than in moveWindow.
    ''' </summary>
    Private Sub setupAutoFill()
        Dim i As Integer
        afFrame = New MyFrameBox
        afFrame.Text = "Auto Fill"
        setupTab.Controls.Add(afFrame)
        afFrame.Width = 120
        For i = 0 To UBound(afButton)
            afButton(i) = New Button
            afFrame.Controls.Add(afButton(i))
            With afButton(i)
                .Font = New Font("Arial", fontSize8, FontStyle.Regular)
                AddHandler .Click, AddressOf afbuttonClick
                .Tag = i
                .Width = 100
            End With
        Next
        For i = 0 To 1
            afText(i) = New MyTextBox
            afFrame.Controls.Add(afText(i))
            afText(i).Font = New Font("Arial", fontSize8, FontStyle.Regular)
            afText(i).TextAlign = HorizontalAlignment.Center
            afText(i).myMaxValue = 100
            afText(i).myMinValue = 0
            afLabel(i) = New Label
            afFrame.Controls.Add(afLabel(i))
            afLabel(i).AutoSize = True
            afLabel(i).Font = New Font("Arial", fontSize8, FontStyle.Regular)

        Next
        afLabel(0).Text = "Max"
        afLabel(1).Text = "Min"
        afButton(0).Text = "PPS Percent"
        afButton(1).Visible = False
        afText(0).Width = 50
        afText(1).Width = 50
        afText(0).Text = "100.0"
        afText(1).Text = "0.0"
        afLabel(0).Location = New Point(10, 20)
        afLabel(1).Location = New Point(10, afLabel(0).Bottom + 10)
        afText(0).Location = New Point(50, 20 - LabelToTextBoxOffset)
        afText(1).Location = New Point(50, afLabel(0).Bottom + 10 - LabelToTextBoxOffset)

        afButton(0).Location = New Point(10, afText(1).Bottom + 10)
        afButton(1).Location = New Point(afButton(0).Left, afButton(0).Bottom + 10)

    End Sub
    ''' <summary>
    ''' Fills the 11 PPS breakpoints with evenly spaced values from Min to Max, so 0 and 100 give 0,
    ''' 10, ..., 100, and then sends blocks 14 and 15. Min has to be strictly below Max; equal or
    ''' reversed values show a message and change nothing.
    ''' </summary>
    Private Sub afbuttonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer, incre As Single, min As Single, max As Single, temp As Single

        min = afText(1).SingleValue
        max = afText(0).SingleValue
        If min < max Then
            incre = (max - min) / 10
            For i = 0 To 10
                temp = min + incre * i
                adjustArray(temp, i, 0, MY_GRID_PPS)
            Next
            writeEtcArrays(MY_GRID_PPS)
        Else
            frmMain.myMsgBox("min must be less than max", myMsgBoxType.Ok)
        End If

    End Sub

End Class
