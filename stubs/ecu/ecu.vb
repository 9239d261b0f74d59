''' <summary>
''' A stand-in for the ECU, which these machines lack: it answers frmEthernet's requests over UDP
''' on 127.0.0.1. Usage: ecu.exe port readings-file
''' It keeps the 20 ETC blocks as written (zeros until then), answers the real-time request with
''' the readings in the file (name=value a line, realTimeData's field names; a missing name reads
''' 0), read again for each request, and prints a line for each block written and reset code taken.
''' </summary>
Module ecu
    Private Const ETC_BLOCK_SIZE As Integer = 12
    ''' <summary>
    ''' The real-time readings in the order that frmEthernet.ReadEtcRealTime reads them.
    ''' </summary>
    Private readingNames() As String = {"etcPpsAunits", "etcPpsBunits", "etcPpsApercent", "etcPpsBpercent",
        "etcPpsPercent", "etcTpsDesiredPercent", "etc1TpsPercent", "etc2TpsPercent",
        "etc1ControlVoltage", "etc2ControlVoltage",
        "etcA1TpsUnits", "etcB1TpsUnits", "etcA1TpsPercent", "etcB1TpsPercent",
        "etcA2TpsUnits", "etcB2TpsUnits", "etcA2TpsPercent", "etcB2TpsPercent",
        "etcPpsSensorStatus", "etcPpsConfigStatus", "etcTps1SensorStatus", "etcTps1ConfigStatus",
        "etcTps2SensorStatus", "etcTps2ConfigStatus", "etcSystemMode", "battery.cal"}

    Sub Main(ByVal args() As String)
        Dim blocks(19)() As Byte, i As Integer, request() As Byte, answer() As Byte
        Dim from As IPEndPoint = Nothing
        For i = 0 To UBound(blocks)
            blocks(i) = New Byte(ETC_BLOCK_SIZE - 1) {}
        Next
        Using udp As New UdpClient()
            ' Mono shares ports by default, which would let a client's own socket take this one.
            udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
            udp.Client.Bind(New IPEndPoint(IPAddress.Loopback, CInt(args(0))))
            Console.WriteLine("ECU stand-in listening on 127.0.0.1:" + args(0))
            Do
                request = udp.Receive(from)
                Select Case request(0)
                    Case 1
                        answer = New Byte(1 + ETC_BLOCK_SIZE) {}
                        blocks(request(1)).CopyTo(answer, 2)
                    Case 2
                        Array.Copy(request, 2, blocks(request(1)), 0, ETC_BLOCK_SIZE)
                        Dim values As New List(Of String)
                        For i = 0 To ETC_BLOCK_SIZE - 2 Step 2
                            values.Add(BitConverter.ToInt16(blocks(request(1)), i).ToString)
                        Next
                        Console.WriteLine("block " + CStr(request(1)) + " written: " + String.Join(" ", values))
                        answer = New Byte(1) {}
                    Case 3
                        answer = readings(args(1))
                    Case Else
                        Console.WriteLine("reset event counters: " + CStr(request(1)))
                        answer = New Byte(1) {}
                End Select
                answer(0) = request(0)
                If request.Length > 1 Then answer(1) = request(1)
                udp.Send(answer, answer.Length, from)
            Loop
        End Using
    End Sub

    Private Function readings(ByVal file As String) As Byte()
        Dim answer(4 * readingNames.Length) As Byte, part() As String
        For Each line As String In IO.File.ReadAllLines(file)
            part = line.Split("="c)
            If part.Length = 2 Then
                Dim i As Integer = Array.IndexOf(readingNames, part(0).Trim)
                If i >= 0 Then BitConverter.GetBytes(Single.Parse(part(1), Globalization.CultureInfo.InvariantCulture)).CopyTo(answer, 1 + 4 * i)
            End If
        Next
        Return answer
    End Function
End Module
