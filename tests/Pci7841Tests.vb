''' <summary>
''' Checks the card 0 driver with both ports together, where frames sent on port 0 are expected to
''' arrive on port 1. xUnit builds a fresh instance per test, so the field initializers open both
''' ports and Dispose closes them. Tests that close or reopen a port rely on that reset before the
''' next test.
''' </summary>
Public Class Pci7841Tests
    Implements IDisposable

    ' Card 0's two ports, opened for each test.
    Private ReadOnly h0 As Integer = CanOpenDriver(0, 0)
    Private ReadOnly h1 As Integer = CanOpenDriver(0, 1)

    Public Sub Dispose() Implements IDisposable.Dispose
        CanCloseDriver(h0)
        CanCloseDriver(h1)
    End Sub

    <Fact>
    Public Sub OpensAndClosesPorts()
        Assert.True(GetDriverVersion() > 0)
        ' Handles come out as 0 and 1. Reopening port 1 or opening port 2 gives -1, and card 1
        ' port 1 gets handle 3.
        Assert.Equal({0, 1, -1, -1, 3}, {h0, h1, CanOpenDriver(0, 1), CanOpenDriver(0, 2), CanOpenDriver(1, 1)})
        ' A handle closes only once. The second close reports it invalid, and a closed handle's Tx
        ' error count reads 255.
        Assert.Equal({NoError, Error_Invalid_Handle}, {CanCloseDriver(3), CanCloseDriver(3)})
        Assert.Equal(255, CanGetTxErrorCount(3))
    End Sub

    <Fact>
    Public Sub ConfiguresAndDetectsTheBaudrate()
        Dim config As New PORT_STRUCT With {.mode = 1, .accMask = 2, .baudrate = 3, .brp = 4, .sam = 5}, readBack As PORT_STRUCT
        CanConfigPort(h0, config)
        CanGetPortConfig(h0, readBack)
        Assert.Equal(config, readBack)
        ' Port 1 detects rate 3, set on port 0, and times out once port 0 is closed.
        Assert.Equal(3, CanDetectBaudrate(h1, 10))
        CanCloseDriver(h0)
        Assert.Equal(Error_Timeout, CanDetectBaudrate(h1, 10))
    End Sub

    <Fact>
    Public Sub SendsFramesToTheOtherPort()
        Dim frame As New CAN_PACKET With {.CAN_ID = &H123, .rtr = 1, .len = 2, .data0 = 1, .data1 = 2, .data2 = 3}, r As CAN_PACKET
        Assert.Equal({0, 0, 2, 0}, {CanSendMsg(h0, frame), CanSendMsg(h0, New CAN_PACKET), CanGetRcvCnt(h1), CanRcvMsg(h1, r)})
        ' With len 2 only data0 and data1 travel, so data2, set to 3, arrives as 0.
        Assert.Equal({&H123, 1, 2, 1, 2, 0}, {r.CAN_ID, r.rtr, r.len, r.data0, r.data1, r.data2})
        Assert.NotEqual(0, r.time)
        CanClearRxBuffer(h1)
        Assert.Equal({0, Error_Receive_Message}, {CanGetRcvCnt(h1), CanRcvMsg(h1, r)})
        CanDisableReceive(h1)
        ' The frame stays pending and must be cleared before sending works again.
        Assert.Equal(Error_Send_Message, CanSendMsg(h0, frame))
        CanClearTxBuffer(h0)
        CanEnableReceive(h1)
        Assert.Equal(NoError, CanSendMsg(h0, frame))
    End Sub

    <Fact>
    Public Sub KeepsAFrameThatNobodyTakes()
        Dim status As PORT_STATUS
        CanCloseDriver(h1)
        Assert.Equal(Error_Send_Message, CanSendMsg(h0, New CAN_PACKET))
        CanGetPortStatus(h0, status)
        CanOpenDriver(0, 1)
        ' The status was read before port 1 reopened. While the frame is pending, bit 4 is clear
        ' and the Tx error count is 8.
        Assert.Equal({0, 8, Error_Send_Message}, {status.reg And 4, CanGetTxErrorCount(h0), CanSendMsg(h0, New CAN_PACKET)})
        CanClearTxBuffer(h0)
        CanGetPortStatus(h0, status)
        Assert.Equal({4, NoError}, {status.reg And 4, CanSendMsg(h0, New CAN_PACKET)})
    End Sub

    <Fact>
    Public Sub ReportsAnOverrunUntilCleared()
        Dim status As PORT_STATUS
        ' 0 To 64 sends 65 frames, one past the 64 the receive count stops at.
        For i = 0 To 64
            CanSendMsg(h0, New CAN_PACKET)
        Next
        CanGetPortStatus(h1, status)
        Assert.Equal({64, 3, 9}, {CanGetRcvCnt(h1), status.reg And 3, CanGetIntStatusReg(h1) And 9})
        CanClearOverrun(h1)
        CanGetPortStatus(h1, status)
        ' Bit 0 stays set, while status bit 1 and interrupt bit 3 clear.
        Assert.Equal({1, 1}, {status.reg And 3, CanGetIntStatusReg(h1) And 9})
    End Sub

    <Fact>
    Public Sub SignalsEventsForAReceivedFrame()
        Dim received, installed As IntPtr
        CanGetReceiveEvent(h1, received)
        ' Port 0 receives nothing here: its event serves as the one installed on port 1.
        CanGetReceiveEvent(h0, installed)
        CanInstallEvent(h1, 0, installed)
        CanSendMsg(h0, New CAN_PACKET)
        Dim a, b As Long
        ' Each event is read as an 8-byte counter, and one frame sets both to 1.
        read(received, a, 8)
        read(installed, b, 8)
        Assert.Equal({1L, 1L}, {a, b})
    End Sub

    Private Declare Function read Lib "libc.so.6" (fd As IntPtr, ByRef count As Long, size As Long) As Long

    <Fact>
    Public Sub KeepsLedsAndErrorRegisters()
        CanSetLedStatus(h0, 2, 1)
        Assert.Equal({1, 0, 96}, {CanGetLedStatus(h0, 2), CanGetLedStatus(h0, 3), CanGetErrorWarningLimit(h0)})
        CanSetErrorWarningLimit(h0, 120)
        CanSetTxErrorCount(h0, 16)
        ' Registers 11, 12 and 14 read back through the arbitration-lost, error-code and Rx error
        ' count getters, and limit 120 reads back from register 13.
        c_7841_Write(h0, 11, 1)
        c_7841_Write(h0, 12, 2)
        c_7841_Write(h0, 14, 3)
        Assert.Equal(New Byte() {120, 16, 1, 2, 3}, {c_7841_Read(h0, 13), CanGetTxErrorCount(h0), CanGetArbitrationLostBit(h0), CanGetErrorCode(h0), CanGetRxErrorCount(h0)})
    End Sub

End Class
