''' <summary>
''' The link to the ECU: UDP to ecuAddress (host:port), one request and its answer for each call.
''' An answer that does not come within ANSWER_WAIT sets ecuOnline False, and while offline nothing
''' is sent until Connect. Each request and answer starts with its command byte:
''' read block      1, block                 answer 1, block, the block's ETC_BLOCK_SIZE bytes
''' write block     2, block, its bytes      answer 2, block
''' real time       3                        answer 3, the readings as Singles in ReadEtcRealTime's order
''' reset counters  4, code                  answer 4, code
''' A block holds up to six Shorts, little-endian, in the layout of etcBlock.
''' </summary>
Public Class frmEthernet
    Inherits System.Windows.Forms.Form
    Public ecuAddress As String = ""
    Private Const ANSWER_WAIT As Integer = 500
    Private Const ETC_BLOCK_COUNT As Integer = 20
    Private Const ETC_BLOCK_SIZE As Integer = 12
    Private Const CMD_READ_ETC As Byte = 1
    Private Const CMD_WRITE_ETC As Byte = 2
    Private Const CMD_READ_REAL_TIME As Byte = 3
    Private Const CMD_RESET_EVENT_COUNTERS As Byte = 4
    Private blockValue(ETC_BLOCK_SIZE \ 2 - 1) As Short, blockStore As Boolean
    Private answer() As Byte, answerIndex As Integer

    ''' <summary>
    ''' Reads every ETC block into engineData; ecuOnline stays True only if all of them answer.
    ''' </summary>
    Public Sub Connect()
        Dim block As Integer
        ecuOnline = True
        For block = 0 To ETC_BLOCK_COUNT - 1
            ReadEtc(block)
        Next
    End Sub
    Public Sub ReadEtc(ByVal block As Integer)
        Dim i As Integer
        If Not exchange(New Byte() {CMD_READ_ETC, block}) Then Exit Sub
        For i = 0 To UBound(blockValue)
            blockValue(i) = BitConverter.ToInt16(answer, 2 + 2 * i)
        Next
        blockStore = True
        etcBlock(block)
    End Sub
    Public Sub WriteEtc(ByVal block As Integer)
        Dim request(1 + ETC_BLOCK_SIZE) As Byte, i As Integer
        Array.Clear(blockValue, 0, blockValue.Length)
        blockStore = False
        etcBlock(block)
        request(0) = CMD_WRITE_ETC
        request(1) = block
        For i = 0 To UBound(blockValue)
            BitConverter.GetBytes(blockValue(i)).CopyTo(request, 2 + 2 * i)
        Next
        exchange(request)
    End Sub
    Public Sub ReadEtcRealTime()
        If Not exchange(New Byte() {CMD_READ_REAL_TIME}) Then Exit Sub
        answerIndex = 1
        With realTimeData
            reading(.etcPpsAunits) : reading(.etcPpsBunits) : reading(.etcPpsApercent) : reading(.etcPpsBpercent)
            reading(.etcPpsPercent) : reading(.etcTpsDesiredPercent) : reading(.etc1TpsPercent) : reading(.etc2TpsPercent)
            reading(.etc1ControlVoltage) : reading(.etc2ControlVoltage)
            reading(.etcA1TpsUnits) : reading(.etcB1TpsUnits) : reading(.etcA1TpsPercent) : reading(.etcB1TpsPercent)
            reading(.etcA2TpsUnits) : reading(.etcB2TpsUnits) : reading(.etcA2TpsPercent) : reading(.etcB2TpsPercent)
            reading(.etcPpsSensorStatus) : reading(.etcPpsConfigStatus)
            reading(.etcTps1SensorStatus) : reading(.etcTps1ConfigStatus)
            reading(.etcTps2SensorStatus) : reading(.etcTps2ConfigStatus)
            reading(.etcSystemMode) : reading(.battery.cal)
        End With
    End Sub
    ''' <summary>
    ''' 7 turns the ECU's error checks off, 8 on.
    ''' </summary>
    Public Sub ResetEventCounters(ByVal code As Byte)
        exchange(New Byte() {CMD_RESET_EVENT_COUNTERS, code})
    End Sub

    Private Sub reading(ByRef value As Single)
        value = BitConverter.ToSingle(answer, answerIndex)
        answerIndex += 4
    End Sub
    ''' <summary>
    ''' Sends request and keeps its answer. False, and offline, when no answer comes in time.
    ''' </summary>
    Private Function exchange(ByVal request() As Byte) As Boolean
        Dim part() As String = ecuAddress.Split(":"c), from As Net.IPEndPoint = Nothing
        If Not ecuOnline Then Return False
        Try
            Using udp As New Net.Sockets.UdpClient
                udp.Client.ReceiveTimeout = ANSWER_WAIT
                udp.Connect(part(0), part(1))
                udp.Send(request, request.Length)
                answer = udp.Receive(from)
            End Using
        Catch ex As Exception
            ecuOnline = False
        End Try
        Return ecuOnline
    End Function
    ''' <summary>
    ''' Copies a block's fields from blockValue into engineData when blockStore is set, and from
    ''' engineData into blockValue when not. The blocks, as frmEtc writes them:
    ''' 0 enables, mode and manual voltages; 1 P and I gains;
    ''' 2+2n TPS sensor n's type and 0%/100% points, 3+2n its filter and range limits;
    ''' 10+2n and 11+2n the same for pedal sensor n;
    ''' 14/15 points 0-5/6-10 of the PPS axis, 16/17 of the primary map, 18/19 of the secondary.
    ''' </summary>
    Private Sub etcBlock(ByVal block As Integer)
        Dim n As Integer, i As Integer, map() As Short
        With engineData
            Select Case block
                Case 0
                    field(0, .etcEnable(0)) : field(1, .etcEnable(1)) : field(2, .etcMode)
                    field(3, .etcOpenLoopVoltage(0)) : field(4, .etcOpenLoopVoltage(1))
                Case 1
                    field(0, .etcGainP) : field(1, .etcGainI)
                Case 2 To 9
                    sensorBlock(block - 2, .etcTpsType, .etcTpsFilterType, .etcTps0Percent, .etcTps100Percent, .etcTpsLowRange, .etcTpsHighRange)
                Case 10 To 13
                    sensorBlock(block - 10, .etcPpsType, .etcPpsFilterType, .etcPps0Percent, .etcPps100Percent, .etcPpsLowRange, .etcPpsHighRange)
                Case 14 To 19
                    map = New Short()() {.etcPpsSetpointArray, .etcTpsPrimarySetpointArray, .etcTpsSecondarySetpointArray}((block - 14) \ 2)
                    n = 6 * (block Mod 2)
                    For i = n To Math.Min(n + 5, UBound(map))
                        field(i - n, map(i))
                    Next
            End Select
        End With
    End Sub
    ''' <summary>
    ''' The k-th block of a sensor kind: sensor k \ 2's type and 0%/100% points for an even k, its filter
    ''' and range limits for an odd one.
    ''' </summary>
    Private Sub sensorBlock(ByVal k As Integer, ByVal type() As Byte, ByVal filter() As Byte, ByVal zero() As Short,
                            ByVal full() As Short, ByVal low() As Short, ByVal high() As Short)
        Dim n As Integer = k \ 2
        If k Mod 2 = 0 Then
            field(0, type(n)) : field(1, zero(n)) : field(2, full(n))
        Else
            field(0, filter(n)) : field(1, low(n)) : field(2, high(n))
        End If
    End Sub
    Private Sub field(ByVal i As Integer, ByRef value As Short)
        If blockStore Then
            value = blockValue(i)
        Else
            blockValue(i) = value
        End If
    End Sub
End Class
