Public Structure userType
    ' This structure defines the user preferences

    Dim enable As Byte
    ''' <summary>
    ''' These arrays start as Nothing until sized; copies of the structure share the same arrays.
    ''' </summary>
    Dim channelArray() As Short                 ' link to 4 z1c channels
    Dim typeArray() As Short                    ' link to two types of a module (tap for lines, spur for equipment)
    Dim channel As Byte
    Dim type As Byte
    Dim channelFormat As String
    Dim typeFormat As String
    Dim nameArray() As Byte
    Dim nameString As String

End Structure

Public Structure windowType
    ' window location and size

    Dim top As Integer
    Dim left As Integer
    Dim width As Integer
    Dim height As Integer
    Dim open As Boolean
    Dim windowState As Integer

End Structure

Public Structure engineDataType
    ' The ECU's throttle control settings, read and written in blocks by frmEthernet.
    ' sized gives a copy with every array sized.

    Dim etcEnable() As Byte
    Dim etcMode As Byte
    Dim etcOpenLoopVoltage() As Short       ' percent of battery voltage, -100..100
    Dim etcGainP As Short
    Dim etcGainI As Short
    Dim etcTpsType() As Byte                ' ETC_SENSOR_TYPE_*, sensors 1A, 1B, 2A, 2B
    Dim etcTpsFilterType() As Byte
    Dim etcTps0Percent() As Short           ' millivolts, or tenths of a percent for PWM
    Dim etcTps100Percent() As Short
    Dim etcTpsLowRange() As Short
    Dim etcTpsHighRange() As Short
    Dim etcPpsType() As Byte                ' pedal sensors A, B
    Dim etcPpsFilterType() As Byte
    Dim etcPps0Percent() As Short
    Dim etcPps100Percent() As Short
    Dim etcPpsLowRange() As Short
    Dim etcPpsHighRange() As Short
    Dim etcPpsSetpointArray() As Short      ' map points, tenths of a percent
    Dim etcTpsPrimarySetpointArray() As Short
    Dim etcTpsSecondarySetpointArray() As Short

    Public Shared Function sized() As engineDataType
        Dim data As engineDataType
        ReDim data.etcEnable(1), data.etcOpenLoopVoltage(1)
        ReDim data.etcTpsType(3), data.etcTpsFilterType(3), data.etcTps0Percent(3), data.etcTps100Percent(3)
        ReDim data.etcTpsLowRange(3), data.etcTpsHighRange(3)
        ReDim data.etcPpsType(1), data.etcPpsFilterType(1), data.etcPps0Percent(1), data.etcPps100Percent(1)
        ReDim data.etcPpsLowRange(1), data.etcPpsHighRange(1)
        ReDim data.etcPpsSetpointArray(10), data.etcTpsPrimarySetpointArray(10), data.etcTpsSecondarySetpointArray(10)
        Return data
    End Function

End Structure

Public Structure calType
    Dim cal As Single
End Structure

Public Structure realTimeDataType
    ' live readings from the ECU, filled by frmEthernet.ReadEtcRealTime

    Dim etcPpsAunits As Single              ' volts, or duty cycle 0..1 for PWM
    Dim etcPpsBunits As Single
    Dim etcPpsApercent As Single
    Dim etcPpsBpercent As Single
    Dim etcPpsPercent As Single
    Dim etcTpsDesiredPercent As Single
    Dim etc1TpsPercent As Single
    Dim etc2TpsPercent As Single
    Dim etc1ControlVoltage As Single
    Dim etc2ControlVoltage As Single
    Dim etcA1TpsUnits As Single
    Dim etcB1TpsUnits As Single
    Dim etcA1TpsPercent As Single
    Dim etcB1TpsPercent As Single
    Dim etcA2TpsUnits As Single
    Dim etcB2TpsUnits As Single
    Dim etcA2TpsPercent As Single
    Dim etcB2TpsPercent As Single
    Dim etcPpsSensorStatus As Byte
    Dim etcPpsConfigStatus As Byte
    Dim etcTps1SensorStatus As Byte
    Dim etcTps1ConfigStatus As Byte
    Dim etcTps2SensorStatus As Byte
    Dim etcTps2ConfigStatus As Byte
    Dim etcSystemMode As Byte
    Dim battery As calType                  ' volts

End Structure
