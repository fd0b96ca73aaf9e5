' Binds the native 7841.dll entry points for a CAN port so Visual Basic code can call them
' directly. CanOpenDriver turns a card and port number into an Integer handle, which every other
' call takes as its first argument and which CanCloseDriver gives back. Configuration, status and
' message data cross the boundary as the structures below, passed ByRef so the DLL can read or
' fill them in place. The constants at the end give names to zero and to several negative Integer
' results.
Imports System
Imports Microsoft.Win32.SafeHandles

Module Pci7841

    ''' <summary>
    ''' Marshaled with the default sequential layout, so field order and sizes must match what the
    ''' DLL expects. The eight data bytes are separate fields so that the payload stays inline
    ''' without marshaling attributes.
    ''' </summary>
    Structure CAN_PACKET
        Dim CAN_ID As Integer
        Dim rtr As Byte
        Dim len As Byte
        Dim data0 As Byte
        Dim data1 As Byte
        Dim data2 As Byte
        Dim data3 As Byte
        Dim data4 As Byte
        Dim data5 As Byte
        Dim data6 As Byte
        Dim data7 As Byte
        Dim time As Integer
        Dim reserved As Byte
    End Structure

    ''' <summary>
    ''' Passed ByRef to CanConfigPort to apply settings and to CanGetPortConfig to read them back,
    ''' so one instance can round-trip a port's configuration.
    ''' </summary>
    Structure PORT_STRUCT
        Dim mode As Short
        Dim accCode As Integer
        Dim accMask As Integer
        Dim baudrate As Short
        Dim brp As Byte
        Dim tseg1 As Byte
        Dim tseg2 As Byte
        Dim sjw As Byte
        Dim sam As Byte
    End Structure

    ''' <summary>
    ''' A one-byte wrapper so that CanGetPortStatus can write the status through a reference.
    ''' </summary>
    Structure PORT_STATUS
        Dim reg As Byte
    End Structure


    Declare Function GetDriverVersion Lib "7841.dll" Alias "GetDriverVersion" () As Short
    Declare Function CanOpenDriver Lib "7841.dll" Alias "CanOpenDriver" (ByVal card As Integer, ByVal port As Integer) As Integer
    Declare Function CanCloseDriver Lib "7841.dll" Alias "CanCloseDriver" (ByVal handle As Integer) As Integer
    Declare Function CanConfigPort Lib "7841.dll" Alias "CanConfigPort" (ByVal handle As Integer, ByRef PortStruct As PORT_STRUCT) As Integer
    Declare Function CanGetPortStatus Lib "7841.dll" Alias "CanGetPortStatus" (ByVal handle As Integer, ByRef PortStatus As PORT_STATUS) As Integer
    Declare Function CanGetPortConfig Lib "7841.dll" Alias "CanGetPortConfig" (ByVal handle As Integer, ByRef PortStruct As PORT_STRUCT) As Integer
    Declare Function CanDetectBaudrate Lib "7841.dll" Alias "CanDetectBaudrate" (ByVal handle As Integer, ByVal miliSecs As Integer) As Integer
    ''' <summary>
    ''' Both overloads share one entry point. The IntPtr form hands back the raw event handle, while
    ''' the SafeWaitHandle form lets the marshaler wrap it for use with .NET wait handles.
    ''' </summary>
    Declare Sub CanGetReceiveEvent Lib "7841.dll" Alias "CanGetReceiveEvent" (ByVal handle As Integer, ByRef hEvent As IntPtr)
    Declare Sub CanGetReceiveEvent Lib "7841.dll" Alias "CanGetReceiveEvent" (ByVal handle As Integer, ByRef hEvent As SafeWaitHandle)
    Declare Function CanGetRcvCnt Lib "7841.dll" Alias "CanGetRcvCnt" (ByVal handle As Integer) As Integer
    ''' <summary>
    ''' Overloaded the same way, so an event can be registered from either a raw handle or a
    ''' SafeWaitHandle; index crosses as a 16-bit Short.
    ''' </summary>
    Declare Function CanInstallEvent Lib "7841.dll" Alias "CanInstallEvent" (ByVal handle As Integer, ByVal index As Short, ByVal hEvent As IntPtr) As Integer
    Declare Function CanInstallEvent Lib "7841.dll" Alias "CanInstallEvent" (ByVal handle As Integer, ByVal index As Short, ByVal hEvent As SafeWaitHandle) As Integer
    Declare Function CanGetLedStatus Lib "7841.dll" Alias "CanGetLedStatus" (ByVal handle As Integer, ByVal index As Integer) As Integer
    Declare Sub CanSetLedStatus Lib "7841.dll" Alias "CanSetLedStatus" (ByVal handle As Integer, ByVal index As Integer, ByVal mode As Integer)
    Declare Function CanEnableReceive Lib "7841.dll" Alias "CanEnableReceive" (ByVal handle As Integer) As Integer
    Declare Function CanDisableReceive Lib "7841.dll" Alias "CanDisableReceive" (ByVal handle As Integer) As Integer
    ''' <summary>
    ''' Both calls take the packet ByRef: CanSendMsg reads the filled structure, and CanRcvMsg
    ''' writes the received message into the caller's instance.
    ''' </summary>
    Declare Function CanSendMsg Lib "7841.dll" Alias "CanSendMsg" (ByVal handle As Integer, ByRef packet As CAN_PACKET) As Integer
    Declare Function CanRcvMsg Lib "7841.dll" Alias "CanRcvMsg" (ByVal handle As Integer, ByRef packet As CAN_PACKET) As Integer
    Declare Sub CanClearOverrun Lib "7841.dll" Alias "CanClearOverrun" (ByVal handle As Integer)
    Declare Sub CanClearRxBuffer Lib "7841.dll" Alias "CanClearRxBuffer" (ByVal handle As Integer)
    Declare Sub CanClearTxBuffer Lib "7841.dll" Alias "CanClearTxBuffer" (ByVal handle As Integer)
    Declare Function CanGetArbitrationLostBit Lib "7841.dll" Alias "CanGetArbitrationLostBit" (ByVal handle As Integer) As Byte
    Declare Function CanGetErrorCode Lib "7841.dll" Alias "CanGetErrorCode" (ByVal handle As Integer) As Byte
    Declare Function CanGetErrorWarningLimit Lib "7841.dll" Alias "CanGetErrorWarningLimit" (ByVal handle As Integer) As Byte
    Declare Function CanSetErrorWarningLimit Lib "7841.dll" Alias "CanSetErrorWarningLimit" (ByVal handle As Integer, ByVal limit As Byte) As Byte
    Declare Function CanGetRxErrorCount Lib "7841.dll" Alias "CanGetRxErrorCount" (ByVal handle As Integer) As Byte
    Declare Function CanGetTxErrorCount Lib "7841.dll" Alias "CanGetTxErrorCount" (ByVal handle As Integer) As Byte
    Declare Function CanSetTxErrorCount Lib "7841.dll" Alias "CanSetTxErrorCount" (ByVal handle As Integer, ByVal value As Byte) As Byte
    Declare Function CanGetIntStatusReg Lib "7841.dll" Alias "CanGetIntStatusReg" (ByVal handle As Integer) As Byte
    Declare Function c_7841_Read Lib "7841.dll" Alias "c_7841_Read" (ByVal handle As Integer, ByVal offset As Short) As Byte
    Declare Sub c_7841_Write Lib "7841.dll" Alias "c_7841_Write" (ByVal handle As Integer, ByVal offset As Short, ByVal data As Byte)

    ''' <summary>
    ''' NoError is a Short while the failure codes are Integer, so comparing it with an Integer
    ''' result widens it to the same zero.
    ''' </summary>
    Public Const NoError        As Short = 0 '成功
    Public Const Error_Invalid_Handle  As Integer = -1 '指定的控制棒不存在
    Public Const Error_Send_Message As Integer = -2 '传输时发生错误
    Public Const Error_Receive_Message As Integer = -3 '接收时发生错误
    Public Const Error_Timeout  As Integer = -4 '指定时间内无法完成传输
End Module
