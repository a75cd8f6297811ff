' Wraps the husbd.dll USB driver functions so callers can work with managed byte arrays and
' exceptions rather than raw pointers. UsbOpen must be called first: it tries the mask-based open
' and falls back to ObsoleteUnsafeMethods.UsbOpen, recording which path succeeded in the shared
' isobsolete flag. Each later Usb* wrapper reads that flag and hands the call to
' ObsoleteUnsafeMethods when it is set. The send, receive and size wrappers allocate unmanaged
' buffers, copy the data across, free the buffers in Finally blocks, and then turn driver result
' codes into return values or UnplugedException.
Imports System.Runtime.InteropServices

''' <summary>
''' ComVisible(False) keeps these interop declarations hidden from COM clients even if the assembly
''' itself is COM-visible.
''' </summary>
<ComVisible(False)> _
Friend Class UnsafeNativeMethods

    <DllImport("ole32.dll", EntryPoint:="CLSIDFromProgID")> _
    Friend Shared Function CLSIDFromProgID(<MarshalAs(UnmanagedType.LPWStr)> ByVal lpszProgID As String, <Out()> ByRef pclsid As Guid) As Integer
    End Function

    <DllImport("ole32.dll", EntryPoint:="CreateStreamOnHGlobal")> _
    Friend Shared Function CreateStreamOnHGlobal(ByVal hGlobal As IntPtr, ByVal fDeleteOnRelease As Boolean, <Out()> ByRef ppstm As ComTypes.IStream) As Integer
    End Function

    <DllImport("ole32.dll", EntryPoint:="GetHGlobalFromStream")> _
    Friend Shared Function GetHGlobalFromStream(ByVal pstm As ComTypes.IStream, <Out()> ByRef phglobal As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalLock")> _
    Friend Shared Function GlobalLock(ByVal handle As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock")> _
    Friend Shared Function GlobalUnlock(ByVal handle As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The husbd.dll byte-count outputs are typed as IntPtr, so the wrappers below allocate a
    ''' 4-byte unmanaged slot, pass it in, and read the count back with BitConverter.
    ''' </summary>
    <DllImport("husbd.dll", EntryPoint:="Husbd_Open_mask")> _
    Friend Shared Function Husbd_Open_mask(ByVal flag As UInteger, ByVal vendorID As UShort, ByVal productID As UShort, <MarshalAs(UnmanagedType.LPStr)> ByVal slaveID As String, ByVal bufferSize As UInteger) As IntPtr
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_Close")> _
    Friend Shared Function Husbd_Close(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_Send")> _
    Friend Shared Function Husbd_Send(ByVal deviceHandle As IntPtr, ByVal buffer As IntPtr, ByVal bufferLen As UInteger, ByVal lpNumberOfBytesWrite As IntPtr, ByVal timeout As UInteger) As Integer
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_Receive")> _
    Friend Shared Function Husbd_Receive(ByVal deviceHandle As IntPtr, ByVal buffer As IntPtr, ByVal recieveSize As UInteger, ByVal lpNumberOfBytesRead As IntPtr, ByVal timeout As UInteger) As Integer
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_Check")> _
    Friend Shared Function Husbd_Check(ByVal deviceHandle As IntPtr) As UInteger
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_ResetDevice")> _
    Friend Shared Function Husbd_ResetDevice(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_ClearBuff")> _
    Friend Shared Function Husbd_ClearBuff(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_VendorRequest")> _
    Friend Shared Function Husbd_VendorRequest(ByVal deviceHandle As IntPtr, ByVal dir_in As Boolean, ByVal recipient As Byte, ByVal bRequest As Byte, ByVal wValue As UShort, ByVal wIndex As UShort, ByVal wLength As UShort, ByVal data As IntPtr) As Boolean
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_GetReceiveSize")> _
    Friend Shared Function Husbd_GetReceiveSize(ByVal deviceHandle As IntPtr, ByVal lpNumberOfBytesRead As IntPtr) As Integer
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_BulkStart")> _
    Friend Shared Function Husbd_BulkStart(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    <DllImport("husbd.dll", EntryPoint:="Husbd_BulkStop")> _
    Friend Shared Function Husbd_BulkStop(ByVal deviceHandle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The most recent successful UsbOpen sets this flag, and every later wrapper reads it, so the
    ''' choice of driver applies to all handles in the process, not to a single handle.
    ''' </summary>
    Private Shared isobsolete As Boolean = False

    ''' <summary>
    ''' Returns a fixed GUID string in registry brace format, not a System.Guid.
    ''' </summary>
    Public Shared ReadOnly Property UsbDriverClassGUID() As String
        Get
            Return "{D9ADF376-7210-44d5-A25F-324B480AC304}"
        End Get
    End Property

    Friend Shared Function UsbOpen(ByVal vendorID As UShort, ByVal productID As UShort, ByVal slaveID As String) As IntPtr
        Dim checkValue As Long
        Dim handle As IntPtr
        ' UU_MASK_VPS is 44, which is VENDOR 4 + PRODUCT 8 + SLAVE 32, so the driver matches on
        ' vendor ID, product ID and slave ID together.
        Dim flag As UInteger = openMaskFlag.UU_MASK_VPS
        handle = Husbd_Open_mask(flag, vendorID, productID, slaveID, 175104UI)
        ' A handle of -1 means the open failed. Callers must compare against New IntPtr(-1), not
        ' IntPtr.Zero. When the fallback also fails, isobsolete keeps its previous value.
        If handle = New IntPtr(-1) Then
            handle = ObsoleteUnsafeMethods.UsbOpen(vendorID, productID, slaveID)
            If handle <> New IntPtr(-1) Then
                isobsolete = True
            End If
            Return handle
        End If
        isobsolete = False
        ' UsbOpen treats any nonzero Husbd_Check value as failure, for example UU_CHECK_NOTOPEN or
        ' UU_CHECK_NODEVICE. It closes the handle so that no open handle is returned to a caller
        ' who only sees -1.
        checkValue = Husbd_Check(handle)
        If checkValue <> 0 Then
            Husbd_Close(handle)
            handle = New IntPtr(-1)
        End If
        Return handle
    End Function

    Friend Shared Function UsbClose(ByVal handle As IntPtr, ByVal resetFlag As Boolean) As Boolean
        If isobsolete Then
            Return ObsoleteUnsafeMethods.UsbClose(handle, resetFlag)
        End If
        Dim resetResult As Boolean = False
        Dim closeResult As Boolean
        Dim retry As Integer = 0
        ' The reset is tried up to 20 times with a 100 ms sleep before each try, so a device that
        ' never resets delays the close by about 2 seconds. Even then, the close still runs
        ' afterwards.
        While resetFlag And Not resetResult And retry < 20
            Threading.Thread.Sleep(100)
            resetResult = Husbd_ResetDevice(handle)
            retry += 1
        End While
        closeResult = Husbd_Close(handle)
        handle = New IntPtr(-1)
        ' Without a reset asked for, the close alone decides the result.
        Return (resetResult Or Not resetFlag) And closeResult
    End Function

    Friend Shared Function UsbClearBuffer(ByVal handle As IntPtr) As Boolean
        If isobsolete Then
            Return ObsoleteUnsafeMethods.UsbClearBuffer(handle)
        End If
        Return Husbd_ClearBuff(handle)
    End Function

    Friend Shared Function UsbSend(ByVal handle As IntPtr, ByVal buffer() As Byte, ByVal count As Integer, ByVal timeout As UInteger) As UInteger
        If isobsolete Then
            Return ObsoleteUnsafeMethods.UsbSend(handle, buffer, count, timeout)
        End If
        Dim bufferPtr, sizePtr As IntPtr
        Dim written As UInteger = 0
        ' The array is sized from Marshal.SizeOf of a UInteger, which is 4 bytes, matching the
        ' slot the driver writes the byte count into.
        Dim sizeBytes(Marshal.SizeOf(written) - 1) As Byte
        Dim result As Integer = 0
        bufferPtr = Marshal.AllocHGlobal(count)
        sizePtr = Marshal.AllocHGlobal(Marshal.SizeOf(written))
        Try
            ' Only the first count bytes of buffer are copied out, so buffer must hold at least
            ' count bytes.
            Marshal.Copy(buffer, 0, bufferPtr, count)
            result = Husbd_Send(handle, bufferPtr, CUInt(count), sizePtr, timeout)
            Marshal.Copy(sizePtr, sizeBytes, 0, Marshal.SizeOf(written))
            written = CUInt(BitConverter.ToInt32(sizeBytes, 0))
        Finally
            Marshal.FreeHGlobal(bufferPtr)
            Marshal.FreeHGlobal(sizePtr)
        End Try
        ' A short write triggers a device reset but still returns the partial count. For example,
        ' count 64 with written 60 resets the device and returns 60.
        If count <> written Then
            Husbd_ResetDevice(handle)
        End If
        ' On timeout the device is reset, and the result is forced to 0 whatever count the driver
        ' reported. Result codes not handled below fall through and return written unchanged.
        If result = sendResult.HUSBD_SEND_TIMEOUT Then
            written = 0
            Husbd_ResetDevice(handle)
        End If
        If result = sendResult.HUSBD_SEND_REMOVE Then
            Throw New UnplugedException("Device removed")
        End If
        If result = sendResult.HUSBD_SEND_NONEXISTENCE Then
            Throw New UnplugedException("Invalid handle")
        End If
        Return written
    End Function

    ''' <summary>
    ''' Unlike UsbSend, this copies the buffer and the count only when the driver reports
    ''' HUSBD_RECV_OK. On any other result, received stays 0 and buffer is not touched.
    ''' </summary>
    Friend Shared Function UsbReceive(ByVal handle As IntPtr, ByVal buffer() As Byte, ByVal count As Integer, ByVal timeout As UInteger) As UInteger
        If isobsolete Then
            Return ObsoleteUnsafeMethods.UsbReceive(handle, buffer, count, timeout)
        End If
        Dim bufferPtr, sizePtr As IntPtr
        Dim received As Integer = 0
        Dim sizeBytes(Marshal.SizeOf(received) - 1) As Byte
        Dim result As Integer = 0
        bufferPtr = Marshal.AllocHGlobal(count)
        sizePtr = Marshal.AllocHGlobal(Marshal.SizeOf(received))
        Try
            result = Husbd_Receive(handle, bufferPtr, CUInt(count), sizePtr, timeout)
            If result = recvResult.HUSBD_RECV_OK Then
                Marshal.Copy(sizePtr, sizeBytes, 0, Marshal.SizeOf(received))
                received = BitConverter.ToInt32(sizeBytes, 0)
                ' The driver's reported count decides how many bytes land in buffer, so buffer
                ' must have room for that many. Requesting count bytes keeps the expected maximum
                ' at count.
                Marshal.Copy(bufferPtr, buffer, 0, received)
            End If
        Finally
            Marshal.FreeHGlobal(bufferPtr)
            Marshal.FreeHGlobal(sizePtr)
        End Try
        ' A timeout returns 0 rather than throwing, so callers cannot tell it apart from an empty
        ' read by the return value alone.
        If result = recvResult.HUSBD_RECV_TIMEOUT Then
            received = 0
        End If
        If result = recvResult.HUSBD_RECV_REMOVE Then
            Throw New UnplugedException("Device removed")
        End If
        If result = recvResult.HUSBD_RECV_NONEXISTENCE Then
            Throw New UnplugedException("Invalid handle")
        End If
        Return CUInt(received)
    End Function

    Friend Shared Function UsbVendorRequest(ByVal handle As IntPtr, ByVal request As Byte) As Boolean
        If isobsolete Then
            Return ObsoleteUnsafeMethods.UsbVendorRequest(handle, request)
        End If
        Dim result As Boolean
        Dim data As IntPtr = IntPtr.Zero
        ' Sends a host-to-device request (dir_in False) to recipient 0, which is
        ' UU_RECIPIENT_DEVICE. It passes zero wValue, wIndex and wLength and a null data pointer,
        ' so the request has no data stage and only the bRequest code varies.
        result = Husbd_VendorRequest(handle, False, 0, request, 0, 0, 0, data)
        Return result
    End Function

    Friend Shared Function UsbReceivedSize(ByVal handle As IntPtr) As UInteger
        If isobsolete Then
            Return ObsoleteUnsafeMethods.UsbReceivedSize(handle)
        End If
        Dim sizePtr As IntPtr
        Dim size As Integer = 0
        Dim sizeBytes(Marshal.SizeOf(size) - 1) As Byte
        Dim result As Integer = 0
        sizePtr = Marshal.AllocHGlobal(Marshal.SizeOf(size))
        Try
            result = Husbd_GetReceiveSize(handle, sizePtr)
            ' When the driver returns HUSBD_SIZE_OVER, size stays 0 and no exception is raised.
            ' Only HUSBD_SIZE_NONEXISTENCE is treated as a lost handle.
            If result = recvSizeResult.HUSBD_SIZE_OK Then
                Marshal.Copy(sizePtr, sizeBytes, 0, Marshal.SizeOf(size))
                size = BitConverter.ToInt32(sizeBytes, 0)
            End If
        Finally
            Marshal.FreeHGlobal(sizePtr)
        End Try
        If result = recvSizeResult.HUSBD_SIZE_NONEXISTENCE Then
            Throw New UnplugedException("Invalid handle")
        End If
        Return CUInt(size)
    End Function

    Friend Shared Function UsbBulkStart(ByVal handle As IntPtr) As Boolean
        If isobsolete Then
            ' In fallback mode, the bulk start and stop calls go to ObsoleteUnsafeMethods under
            ' their raw Husbd_ names rather than Usb-prefixed wrappers.
            Return ObsoleteUnsafeMethods.Husbd_BulkStart(handle)
        End If
        Return Husbd_BulkStart(handle)
    End Function

    Friend Shared Function UsbBulkStop(ByVal handle As IntPtr) As Boolean
        If isobsolete Then
            Return ObsoleteUnsafeMethods.Husbd_BulkStop(handle)
        End If
        Return Husbd_BulkStop(handle)
    End Function

    ''' <summary>
    ''' Lists the values Husbd_Check can return. UsbOpen compares against 0 directly rather than
    ''' using these members.
    ''' </summary>
    Friend Enum checkResult As UInteger
        UU_CHECK_OK = 0
        UU_CHECK_NOTOPEN = 1
        UU_CHECK_NODEVICE = 2
    End Enum

    Friend Enum openMaskFlag As UInteger
        UU_MASK_NO = 0
        UU_MASK_CLASS = 1
        UU_MASK_SUBCLASS = 2
        UU_MASK_VENDOR = 4
        UU_MASK_PRODUCT = 8
        UU_MASK_BCDDEVICE = 16
        UU_MASK_SLAVE = 32
        ''' <summary>
        ''' VPS is the bitwise combination of VENDOR, PRODUCT and SLAVE, not a separate driver flag.
        ''' </summary>
        UU_MASK_VPS = 44
    End Enum

    Friend Enum recipientFlag As Integer
        UU_RECIPIENT_DEVICE = 0
        UU_RECIPIENT_INTERFACE = 1
        UU_RECIPIENT_ENDPOINT = 2
        UU_RECIPIENT_OTHER = 3
    End Enum

    ''' <summary>
    ''' Negative values are failures. UsbReceive maps TIMEOUT to a zero count, and maps REMOVE and
    ''' NONEXISTENCE to UnplugedException.
    ''' </summary>
    Friend Enum recvResult As Integer
        HUSBD_RECV_OK = 0
        HUSBD_RECV_TIMEOUT = -1
        HUSBD_RECV_REMOVE = -2
        HUSBD_RECV_NONEXISTENCE = -3
    End Enum

    ''' <summary>
    ''' The size query uses different negative codes from send and receive: -2 here means an invalid
    ''' handle, not a removed device.
    ''' </summary>
    Friend Enum recvSizeResult As Integer
        HUSBD_SIZE_OK = 0
        HUSBD_SIZE_OVER = -1
        HUSBD_SIZE_NONEXISTENCE = -2
    End Enum

    ''' <summary>
    ''' UsbSend resets the device on TIMEOUT and throws UnplugedException on REMOVE or NONEXISTENCE.
    ''' </summary>
    Friend Enum sendResult As Integer
        HUSBD_SEND_OK = 0
        HUSBD_SEND_TIMEOUT = -1
        HUSBD_SEND_REMOVE = -2
        HUSBD_SEND_NONEXISTENCE = -3
    End Enum

End Class
