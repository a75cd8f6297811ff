Imports System.Runtime.InteropServices


' Implmentation of ModbusCommMain


''' <summary>
''' Thin wrappers over the native husbd driver. A handle of -1 means no device. A timeout yields 0
''' bytes, while an unplugged device or an invalid handle throws UnplugedException.
''' </summary>
<ComVisible(False)> _
Public Class ObsoleteUnsafeMethods
    ' Dll "husbd_v1.0.3.0.dll"

    'Structures
#Region "Enumerations"

    ''' <summary>
    ''' Bit flags that choose which descriptor fields must match when opening. UU_MASK_VPS = 0x2C =
    ''' VENDOR (0x04) | PRODUCT (0x08) | SLAVE (0x20).
    ''' </summary>
    Friend Enum openMaskFlag As UInteger
        UU_MASK_NO = &H0
        UU_MASK_CLASS = &H1
        UU_MASK_SUBCLASS = &H2
        UU_MASK_VENDOR = &H4
        UU_MASK_PRODUCT = &H8
        UU_MASK_BCDDEVICE = &H10
        UU_MASK_SLAVE = &H20
        UU_MASK_VPS = &H2C
    End Enum

    Friend Enum checkResult As UInteger
        UU_CHECK_OK = &H0
        UU_CHECK_NOTOPEN = &H1
        UU_CHECK_NODEVICE = &H2
    End Enum

    ''' <summary>
    ''' Negative codes differ between these enums; -2 is "removed" here but "invalid handle" in
    ''' recvSizeResult. Compare a result only with the enum of the call that produced it.
    ''' </summary>
    Friend Enum sendResult As Integer
        HUSBD_SEND_OK = 0
        HUSBD_SEND_TIMEOUT = -1
        HUSBD_SEND_REMOVE = -2
        HUSBD_SEND_NONEXISTENCE = -3
    End Enum

    Friend Enum recvResult As Integer
        HUSBD_RECV_OK = 0
        HUSBD_RECV_TIMEOUT = -1
        HUSBD_RECV_REMOVE = -2
        HUSBD_RECV_NONEXISTENCE = -3
    End Enum

    Friend Enum recvSizeResult As Integer
        HUSBD_SIZE_OK = 0
        HUSBD_SIZE_OVER = -1
        HUSBD_SIZE_NONEXISTENCE = -2
    End Enum

    Friend Enum recipientFlag As Integer
        UU_RECIPIENT_DEVICE = &H0
        UU_RECIPIENT_INTERFACE = &H1
        UU_RECIPIENT_ENDPOINT = &H2
        UU_RECIPIENT_OTHER = &H3
    End Enum

#End Region


    'Function  interface

    '----------------------------------------------------------------------
    ' Usage : Look for USB device indicated by its VendorID, ProductID,SlaveID, and open the communication traffic
    ' Arg   : vendorID     : USB device's vendorID
    '       : productID    : USB device's productID
    '       : slaveID      : USB device's slaveID
    '       : bufferSize   : Size of VS buffer
    ' Ret   : deviceHandle : When succeeded, the handle to the readable/writable asynchronous communication device is returned.(cast to IntPtr type)
    '                        When failed, returns -1.
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_Open_mask")> _
    Friend Shared Function Husbd_Open_mask(ByVal flag As UInteger, ByVal vendorID As UShort, ByVal productID As UShort, <MarshalAs(UnmanagedType.LPStr)> ByVal slaveID As String, ByVal bufferSize As UInteger) As IntPtr
    End Function

    '----------------------------------------------------------------------
    ' Usage : Close HUCONUSB device
    ' Arg   : deviceHandle : the pointer of HUSBD handle needs to be closed
    ' Ret   : Succeeded / Failed.
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_Close")> _
    Friend Shared Function Husbd_Close(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    '----------------------------------------------------------------------
    ' Usage : Send communication data
    ' Arg   : deviceHandle : A Device handle to send a data
    '       : buffer       : Buffer to write the data to be send to device
    '       : bufferLen    : Size of buffer
    '       : timeout      : Time of buffer sending time out ( Unit is ms )
    ' Ret   : Result of buffer sending
    '                        -1 : Timeout
    '                        -2 : USB DEVICE_REMOVE
    '                        -3 : USBD Handle not valid
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_Send")> _
    Friend Shared Function Husbd_Send(ByVal deviceHandle As IntPtr, _
                                          ByVal buffer As System.IntPtr, _
                                          ByVal bufferLen As UInteger, _
                                          ByVal lpNumberOfBytesWrite As IntPtr, _
                                          ByVal timeout As UInteger) As Integer
    End Function

    '----------------------------------------------------------------------
    '   Ret Code=0 OK     : 3C-5013E
    '      less 0 NG: 
    '               HUSBD_RECV_TIMEOUT(-1) Timeout
    '               HUSBD_RECV_REMOVE(-2) Device removed
    '               HUSBD_RECV_NONEXISTENCE(-3) Invalid handle
    '---------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_Receive")> _
    Friend Shared Function Husbd_Receive(ByVal deviceHandle As IntPtr, _
                                         ByVal buffer As System.IntPtr, _
                                         ByVal recieveSize As UInteger, _
                                         ByVal lpNumberOfBytesRead As IntPtr, _
                                         ByVal timeout As UInteger) As Integer
    End Function

    '----------------------------------------------------------------------
    ' Von -> API
    ' Usage : Check the open status of the specified device
    ' Arg   : deviceHandle : A Device Handle to check
    ' Ret   : Being open flag.
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_Check")> _
    Friend Shared Function Husbd_Check(ByVal deviceHandle As IntPtr) As UInteger
    End Function


    '----------------------------------------------------------------------
    ' Usage : Reset the specified device 
    ' Arg   : deviceHandle  : A Device handle to be reseted
    ' Ret   : Reseted flag.
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_ResetDevice")> _
    Friend Shared Function Husbd_ResetDevice(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    '----------------------------------------------------------------------
    ' API -> Von
    ' Usage : Clear the buffer of the specified device
    ' Arg   : deviceHandle  : A Device handle to buffer cleard
    ' Ret   : Cleared flag
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_ClearBuff")> _
    Friend Shared Function Husbd_ClearBuff(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    '----------------------------------------------------------------------
    ' API -> Von
    ' Usage : Request the vendor command to the specified device
    ' Arg   : deviceHandle  : A Device handle to vendor cleared
    ' Ret   : Reseted flag
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_VendorRequest")> _
    Friend Shared Function Husbd_VendorRequest(ByVal deviceHandle As IntPtr, ByVal dir_in As Boolean, ByVal recipient As Byte, ByVal bRequest As Byte, ByVal wValue As UShort, ByVal wIndex As UShort, ByVal wLength As UShort, ByVal data As IntPtr) As Boolean
    End Function

    '----------------------------------------------------------------------
    ' API -> Von
    ' Usage : Get size of received data on the specified device
    ' Arg   : deviceHandle  : A Device handle to get of received data on the specified device
    ' Ret   : Result code
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_GetReceiveSize")> _
    Friend Shared Function Husbd_GetReceiveSize(ByVal deviceHandle As IntPtr, ByVal lpNumberOfBytesRead As IntPtr) As Integer
    End Function

    '----------------------------------------------------------------------
    ' API -> Von
    ' Usage : Start bulk mode
    ' Arg   : deviceHandle  : A Device handle to get of received data on the specified device
    ' Ret   : Reseted flag
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_BulkStart")> _
    Friend Shared Function Husbd_BulkStart(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    '----------------------------------------------------------------------
    ' API -> Von
    ' Usage : Stop bulk mode
    ' Arg   : deviceHandle  : A Device handle to get of received data on the specified device
    ' Ret   : Reseted flag
    '----------------------------------------------------------------------
    <DllImport("husbd_v1.0.3.0.dll", EntryPoint:="Husbd_BulkStop")> _
    Friend Shared Function Husbd_BulkStop(ByVal deviceHandle As IntPtr) As Boolean
    End Function

#Region "USB channel"

    Public Shared ReadOnly Property UsbDriverClassGUID() As String
        Get
            Return "{69910468-8802-11d3-ABC7-A756B2FDFB29}"
        End Get
    End Property

    '----------------------------------------------------------------------
    ' Usage : Look for Modbus device indicated by its VendorID, ProductID,SlaveID, and open the communication traffic
    ' O : HandleOfAsyncCommDev As System.IntPtr  Handle to USB driver
    ' I : VendorID As UInt16  Vendor ID
    ' I : ProductID As UInt16  Product ID of Inverter Module
    ' I : SlaveID As String  Modbus slave ID
    ' R : Returns Handel of USB device
    '----------------------------------------------------------------------
    Friend Overloads Shared Function UsbOpen(ByVal vendorID As UShort, ByVal productID As UShort, ByVal slaveID As String) As IntPtr

        'VBW: 01G-1144      : 変数の宣言
        '------------------------------------------------------------------------
        Dim hCheckStatus As Long
        ' Returns an open, checked handle, or IntPtr(-1). Callers must test for -1, not
        ' IntPtr.Zero.
        Dim hDevice As IntPtr ''device handle of the opened
        ' Only vendor, product and slave ID are matched; class, subclass and bcdDevice are
        ' ignored.
        Dim hOpenFlag As UInteger = CType(openMaskFlag.UU_MASK_VPS, UInteger)
        ' 0x2AC00 = 175,104 bytes (171 KiB) requested for the driver's buffer.
        Const bufferSize As UInteger = &H2AC00

        'VBW: 01G-1144      : オープン処理(DeviceHanFle取得・有無チェック・Openチェック)
        '------------------------------------------------------------------------
        'Open device that the specified number.
        hDevice = ObsoleteUnsafeMethods.Husbd_Open_mask(hOpenFlag, vendorID, productID, slaveID, bufferSize)

        If hDevice = New IntPtr(-1) Then
            'Open failed.
            Return hDevice
        End If

        'Find the specified device is generated
        hCheckStatus = ObsoleteUnsafeMethods.Husbd_Check(hDevice)
        ' Any nonzero check result (not open or no device) closes the handle here. The caller
        ' never receives a handle that opened but failed the check.
        If hCheckStatus <> checkResult.UU_CHECK_OK Then
            'Close the device , hDevice is unused hereafter
            ObsoleteUnsafeMethods.Husbd_Close(hDevice)
            hDevice = New IntPtr(-1)
        End If

        Return hDevice
    End Function

    ''' <summary>
    ''' With resetFlag set, the reset is tried up to 20 times with a 100 ms sleep before each try,
    ''' so the call can block for about 2 s. The handle is closed whether or not the reset worked,
    ''' and must not be used afterwards. Returns False whenever resetFlag is False.
    ''' </summary>
    Friend Shared Function UsbClose(ByVal handle As IntPtr, ByVal resetFlag As Boolean) As Boolean

        Dim cnt As Integer = 0
        Dim resetDevice As Boolean = False
        While resetFlag And Not resetDevice And cnt < 20
            Threading.Thread.Sleep(100)
            resetDevice = ObsoleteUnsafeMethods.Husbd_ResetDevice(handle)
            cnt += 1
        End While

        ObsoleteUnsafeMethods.Husbd_Close(handle)
        handle = New IntPtr(-1)

        Return resetDevice Or Not resetFlag
    End Function

    Friend Shared Function UsbClearBuffer(ByVal handle As IntPtr) As Boolean
        Return ObsoleteUnsafeMethods.Husbd_ClearBuff(handle)
    End Function

    ''' <summary>
    ''' Sends the first count bytes of buffer; count must not exceed buffer.Length, or Marshal.Copy
    ''' throws. Returns the byte count the driver reports written, or 0 on timeout. A removed device
    ''' or an invalid handle throws UnplugedException.
    ''' </summary>
    Friend Shared Function UsbSend(ByVal handle As IntPtr, ByVal buffer As Byte(), ByVal count As Integer, ByVal timeout As UInteger) As UInteger
        ' Copy from queue to driver's buffer.

        'VBW: 01G-1144      : 変数の宣言
        '------------------------------------------------------------------------
        Dim buf As IntPtr
        Dim pcount As IntPtr

        Dim recvPointer1 As UInteger = 0
        ' A four-byte scratch array that receives the written count from unmanaged memory.
        Dim buf1(0 To Marshal.SizeOf(recvPointer1) - 1) As Byte

        Dim result As Integer = 0

        ' Both unmanaged blocks are freed in Finally, so a throwing copy or send does not leak
        ' them.
        buf = Marshal.AllocHGlobal(count)
        pcount = Marshal.AllocHGlobal(Marshal.SizeOf(recvPointer1))

        Try
            ' VBW: 01G-1144      : データ送信処理
            '-------------------------------------------------------------------
            Marshal.Copy(buffer, 0, buf, count)
            result = ObsoleteUnsafeMethods.Husbd_Send(handle, buf, CType(count, UInteger), pcount, timeout)

            ' Copy to memory from unmanaged code.
            '-------------------------------------------------------------------
            Marshal.Copy(pcount, buf1, 0, Marshal.SizeOf(recvPointer1))
            recvPointer1 = CType(BitConverter.ToInt32(buf1, 0), UInteger)

        Finally

            ' Free memory.
            Marshal.FreeHGlobal(buf)
            Marshal.FreeHGlobal(pcount)
        End Try

        'VBW: 01G-1144      : 例外(送信失敗）処理(送信サイズ不正・送信失敗・USB抜去）
        '-------------------------------------------------------------------
        'Husbd_Send 送信サイズ不正時
        If count <> CType(recvPointer1, Long) Then
            'Reset USBIF
            Dim tmpret As Boolean = ObsoleteUnsafeMethods.Husbd_ResetDevice(handle)
        End If

        'Husbd_Send 送信が失敗した時
        If result = ObsoleteUnsafeMethods.sendResult.HUSBD_SEND_TIMEOUT Then
            ' Send data timeout.
            recvPointer1 = 0

            'Reset USBIF
            Dim tmpret As Boolean = ObsoleteUnsafeMethods.Husbd_ResetDevice(handle)
        ElseIf result = ObsoleteUnsafeMethods.sendResult.HUSBD_SEND_REMOVE Then
            'USB抜去
            Throw New UnplugedException("Device removed")
        ElseIf result = ObsoleteUnsafeMethods.sendResult.HUSBD_SEND_NONEXISTENCE Then
            'Handle がInvalid時
            Throw New UnplugedException("Invalid handle")
        End If
        ' A short write resets the device but still returns the partial count; only a timeout
        ' forces the result to 0.
        Return recvPointer1
    End Function

    ''' <summary>
    ''' Receives up to count bytes into buffer, which must hold at least count bytes. Returns the
    ''' byte count read, or 0 on timeout. A removed device or an invalid handle throws
    ''' UnplugedException.
    ''' </summary>
    Friend Shared Function UsbReceive(ByVal handle As IntPtr, ByVal buffer As Byte(), ByVal count As Integer, ByVal timeout As UInteger) As UInteger
        'VBW: 01G-1144      : 変数の宣言
        '------------------------------------------------------------------------
        Dim buf As IntPtr
        Dim precvlength As IntPtr

        Dim recvLengthRet As Integer = 0
        Dim buf1(0 To Marshal.SizeOf(recvLengthRet) - 1) As Byte

        Dim result As Integer = 0

        buf = Marshal.AllocHGlobal(count)
        precvlength = Marshal.AllocHGlobal(Marshal.SizeOf(recvLengthRet))


        Try

            ' VBW: 01G-1144      : データ受信処理
            '------------------------------------------------------------------------
            result = ObsoleteUnsafeMethods.Husbd_Receive(handle, buf, CType(count, UInteger), precvlength, timeout)

            ' Data and length are copied back only on success. On any other result, buffer is left
            ' untouched.
            If 0 = result Then
                'Copy to memory from unmanaged code.
                '------------------------------------------------------------------------
                Marshal.Copy(precvlength, buf1, 0, Marshal.SizeOf(recvLengthRet))
                recvLengthRet = BitConverter.ToInt32(buf1, 0)
                Marshal.Copy(buf, buffer, 0, recvLengthRet)
            End If


        Finally

            Marshal.FreeHGlobal(buf)
            Marshal.FreeHGlobal(precvlength)

        End Try
        'VBW: 01G-1144      : 例外(受信失敗）処理(タイムアウト・受信サイズ不正・USB抜去)
        '------------------------------------------------------------------------

        'Husbd_Recieve　が失敗した時
        If result = ObsoleteUnsafeMethods.recvResult.HUSBD_RECV_TIMEOUT Then
            'Timeout時

            recvLengthRet = 0
        ElseIf result = ObsoleteUnsafeMethods.recvResult.HUSBD_RECV_REMOVE Then
            'Husbd_Receive USB抜去時

            Throw New UnplugedException("Device removed")
        ElseIf result = ObsoleteUnsafeMethods.recvResult.HUSBD_RECV_NONEXISTENCE Then
            'Handle がInvalid時

            Throw New UnplugedException("Invalid handle")
        End If

        Return CType(recvLengthRet, UInteger)
    End Function

    ''' <summary>
    ''' Sends a host-to-device request to the device recipient (0) with wValue, wIndex and wLength
    ''' all 0, so there is no data stage. data stays IntPtr.Zero.
    ''' </summary>
    Friend Shared Function UsbVendorRequest(ByVal handle As IntPtr, ByVal request As Byte) As Boolean
        Dim ret As Boolean
        Dim data As IntPtr

        ret = ObsoleteUnsafeMethods.Husbd_VendorRequest(handle, False, 0, request, 0, 0, 0, data)

        Return ret
    End Function


    ''' <summary>
    ''' Returns the number of bytes waiting in the driver. A size-over result is not raised and
    ''' returns 0, because recvSize stays at its initial value. HUSBD_RECV_OK and HUSBD_SIZE_OK are
    ''' both 0, so the success test works for this call.
    ''' </summary>
    Friend Shared Function UsbReceivedSize(ByVal handle As IntPtr) As UInteger
        Dim buf As IntPtr
        Dim recvSize As Integer = 0
        Dim buf1(0 To Marshal.SizeOf(recvSize) - 1) As Byte
        Dim result As Integer = 0


        buf = Marshal.AllocHGlobal(Marshal.SizeOf(recvSize))

        Try
            result = ObsoleteUnsafeMethods.Husbd_GetReceiveSize(handle, buf)
            If result = ObsoleteUnsafeMethods.recvResult.HUSBD_RECV_OK Then
                ' Cast to managed code from unmanaged code.
                Marshal.Copy(buf, buf1, 0, Marshal.SizeOf(recvSize))
                recvSize = BitConverter.ToInt32(buf1, 0)
            End If

        Finally
            ' Free memory.
            Marshal.FreeHGlobal(buf)

        End Try

        'VBW: 01G-1144      : 例外(受信失敗)処理(受信サイズ不正・USB抜去)
        '-------------------------------------------------------------------
        'Husbd_ReceivedSize サイズオーバー時
        If result = ObsoleteUnsafeMethods.recvSizeResult.HUSBD_SIZE_OVER Then
        End If
        ' Here -2 means an invalid handle, not a removed device.
        If result = ObsoleteUnsafeMethods.recvSizeResult.HUSBD_SIZE_NONEXISTENCE Then
            'Handle がInvalid時
            Throw New UnplugedException("Invalid handle")
        End If

        Return CType(recvSize, UInteger)

    End Function
#End Region
End Class
