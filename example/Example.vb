''' <summary>
''' Sends each hex ID:DATA argument as a frame from port 0 of card 0, then prints every frame port 1
''' receives, both ports sharing one configuration.
''' </summary>
Module Example

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("usage: Example ID:DATA ... (hex)")
            Return
        End If
        Dim port0 = CanOpenDriver(0, 0), port1 = CanOpenDriver(0, 1), config As New PORT_STRUCT With {.baudrate = 3}
        CanConfigPort(port0, config)
        CanConfigPort(port1, config)
        For Each arg In args
            ' Padding to 16 hex digits always yields 8 bytes, e.g. "0102" gives 01 02 then zeros
            ' with len 4 \ 2 = 2.
            Dim parts = arg.Split(":"c), d = Convert.FromHexString(parts(1).PadRight(16, "0"c))
            Dim code = CanSendMsg(port0, New CAN_PACKET With {.CAN_ID = Convert.ToInt32(parts(0), 16), .len = parts(1).Length \ 2,
                .data0 = d(0), .data1 = d(1), .data2 = d(2), .data3 = d(3), .data4 = d(4), .data5 = d(5), .data6 = d(6), .data7 = d(7)})
            If code <> NoError Then Console.WriteLine($"{arg}: send failed with {code}")
        Next
        Dim r As CAN_PACKET
        ' Reads until the receive call reports an error.
        While CanRcvMsg(port1, r) = NoError
            Dim data = {r.data0, r.data1, r.data2, r.data3, r.data4, r.data5, r.data6, r.data7}
            ' Math.Min keeps the printed length within the 8 data bytes.
            Console.WriteLine($"id {r.CAN_ID:X} len {r.len} data {Convert.ToHexString(data, 0, Math.Min(r.len, 8))} time {r.time}")
        End While
        CanCloseDriver(port0)
        CanCloseDriver(port1)
    End Sub

End Module
