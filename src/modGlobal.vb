''' <summary>
''' Program-wide state, constants and unit conversions shared by the windows.
''' </summary>
Public Module modGlobal
    Public Enum winNum
        none
        etc
    End Enum
    Public windowWithFocus As winNum
    Public saveWindow(winNum.etc) As windowType
    ''' <summary>
    ''' Set while the program runs, so a closed tool window is only hidden; cleared when the main
    ''' window closes.
    ''' </summary>
    Public overrideDisposeFlag As Boolean

    Public Const fontSize8 As Single = 8
    Public Const fontSize9 As Single = 9
    Public Const fontSize10 As Single = 10
    Public Const LabelToTextBoxOffset As Integer = 3
    Public ReadOnly DISABLE_COLOR As Color = Color.LightGray

    ''' <summary>
    ''' Sensor types and filter types: a combo adds these lists in order, so an item's index is its
    ''' code.
    ''' </summary>
    Public Const ETC_SENSOR_TYPE_NOT_DEFINED As Integer = 0
    Public Const ETC_SENSOR_TYPE_ANALOG As Integer = 1
    Public Const ETC_SENSOR_TYPE_PWM As Integer = 2
    Public etcSensorTypeArray() As String = {"Not Defined", "Analog", "PWM"}
    Public filterTypeArray() As String = {"None", "Light", "Medium", "Heavy"}

    Public engineData As engineDataType = engineDataType.sized()
    Public realTimeData As realTimeDataType
    Public ecuOnline As Boolean
    Public superUserFlag As Boolean

    Public Enum myMsgBoxType
        Ok
        Critical
    End Enum

    ''' <summary>
    ''' Sensor points are millivolts: 500 is 0.5 V.
    ''' </summary>
    Public Function EcuUnitsToVolts(ByVal units As Short) As Single
        Return units / 1000
    End Function
    ''' <summary>
    ''' Volts to millivolts, capped at maxVolts.
    ''' </summary>
    Public Function VoltsToEcuUnits(ByVal volts As Single, ByVal maxVolts As Single) As Short
        If volts > maxVolts Then volts = maxVolts
        Return volts * 1000
    End Function
    ''' <summary>
    ''' Tenths of a percent: 375 is 37.5 %.
    ''' </summary>
    Public Function EcuUnitsToPercent(ByVal units As Short) As Single
        Return units / 10
    End Function
    ''' <summary>
    ''' A map percent kept to one decimal: 37.5 % is 375.
    ''' </summary>
    Public Function EcuUnitsToPwm(ByVal units As Short) As Single
        Return EcuUnitsToPercent(units)
    End Function
    Public Function PwmToEcuUnits(ByVal percent As Single) As Short
        Return percent * 10
    End Function
    Public Function hex1(ByVal value As Byte) As String
        Return value.ToString("X2")
    End Function
End Module
