' Builds request PDUs for standard Modbus functions and for device-specific EzSQ, password and
' trace functions by appending fields to a caller's PduData through its + operators. Each builder
' appends the function code first, then the fields in order, and sets objectCount. Multi-byte
' integers go out most significant byte first. Every builder catches any exception, logs it
' through SharedResource.TraceEvent and returns False instead of throwing. Bytes appended before a
' failure stay in pdu, so a False result can leave a partly filled list. Two builders check the
' total list length, so they expect pdu to start empty.
Option Strict On

Friend Module PduManager
#Region "Create PDU(Protocol Data Unit) data for request"
    Public Function MakePduReq_ReadCoils(ByRef pdu As PduData, ByVal addr As UInt16, ByVal quantity As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_READ_COILS
            ' Takes a 1-based address and sends it 0-based, so address 1 goes out as 00 00. The
            ' subtraction is done as Integer, so address 0 gives -1; CUShort then throws
            ' OverflowException and the builder returns False.
            pdu += CUShort(addr - 1)
            pdu += quantity
            ' Keeps the requested quantity with the request. Nothing checks it here, so 0 or any
            ' large value is accepted.
            pdu.objectCount = quantity
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_ReadHoldingRegister(ByRef pdu As PduData, ByVal addr As UInt16, ByVal quantity As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_READ_HOLDING_REGISTERS
            ' Uses the same 1-based to 0-based address conversion as the coil read, with the same
            ' failure for address 0.
            pdu += CUShort(addr - 1)
            pdu += quantity
            pdu.objectCount = quantity
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_WriteSingleCoil(ByRef pdu As PduData, ByVal addr As UInt16, ByVal value As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_WRITE_SINGLE_COIL
            pdu += CUShort(addr - 1)
            ' Any nonzero value means ON and is sent as FF 00, while 0 sends 00 00. The argument
            ' therefore acts as a flag, not raw data.
            If value = 0 Then
                pdu += CUShort(0)
            Else
                pdu += CUShort(&HFF00)
            End If
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_WriteSingleRegister(ByRef pdu As PduData, ByVal addr As UInt16, ByVal value As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_WRITE_SINGLE_REGISTER
            pdu += CUShort(addr - 1)
            ' Unlike the coil write, the register value goes out unchanged as two bytes, high byte
            ' first.
            pdu += value
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_Diagnostics(ByRef pdu As PduData, ByVal subFunc As UInt16, ByVal value As String) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_DIAGNOSTICS
            pdu += subFunc
            ' value is hex text appended as raw bytes. An odd-length string throws here, after the
            ' function code and sub-function are already in pdu.
            pdu += value 'Return Query Data
            ' Records the data byte count: "A537" gives 2. When that count is odd, the append
            ' above adds a padding zero that this count does not include.
            pdu.objectCount = CInt(value.Length / 2)
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_WriteMultipleCoils(ByRef pdu As PduData, ByVal addr As UInt16, ByVal value As String) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_WRITE_MULTIPLE_COILS
            pdu += CUShort(addr - 1)
            ' The coil count is the character count, one character per coil. More than 65535
            ' characters overflow the conversion, and the builder returns False.
            pdu += CType(value.Length, UInt16)                     'Quantity of Coils
            ' Rounds up to whole bytes, as the Char() append packs them. 10 coils give 2 bytes;
            ' 20 coils give 3.
            pdu += CType((value.Length + 7) \ 8, Byte)      'Byte count
            ' Each character must be '0' or '1'. Anything else makes the bit packing throw, with
            ' the address, quantity and byte count already appended.
            pdu += value.ToCharArray()                             'Output value
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_WriteMultipleRegisters(ByRef pdu As PduData, ByVal addr As UInt16, ByVal value As String) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_WRITE_MULTIPLE_REGISTERS
            pdu += CUShort(addr - 1)
            ' value is hex text with four digits per register, so "000A0102" declares 2 registers
            ' and 4 data bytes. The byte count must fit in a Byte, so a byte count above 255
            ' throws and returns False.
            pdu += CType(value.Length \ 4, UInt16)          'Quantity of Registers
            pdu += CType(value.Length \ 2, Byte)            'Byte count
            pdu += value                                    'Register value
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EIT_ReadDeviceIdentification(ByRef pdu As PduData, ByVal deviceId As Byte, ByVal objId As Byte) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_ENCAPSULATED_INTERFACE_TRANSPORT
            pdu += MEITYPE_READ_DEVICE_IDENTIFICATION
            pdu += deviceId                                         '0x01/0x02/0x03/0x04
            pdu += objId                                            '0x00-0xFF
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EzsqDownLoadReadyReq(ByRef pdu As PduData, ByVal reqCode As UInt16, ByVal frameCount As UInt32) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_EZSQ_DOWNLOAD_READY
            ' The length byte counts the bytes that follow it: 2 for reqCode plus 4 for frameCount
            ' makes 6.
            pdu += CByte(6)
            pdu += reqCode
            pdu += frameCount
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EzsqDownLoadRequestReq(ByRef pdu As PduData, ByVal programData As String) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_EZSQ_DOWNLOAD_REQUEST
            ' The length byte declares 8 data bytes. The size check below rejects any programData
            ' that leaves the finished list at a length other than 10 bytes.
            pdu += CByte(8)
            pdu += programData
            ' Counts the whole list, including the function code and anything already in pdu. On a
            ' mismatch, Exit Try skips the success path, so the result stays False with no log
            ' entry and the appended bytes remain.
            If pdu.Count <> 10 Then
                Exit Try
            End If
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EzsqUpLoadReadyReq(ByRef pdu As PduData, ByVal reqCode As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_EZSQ_UPLOAD_READY
            ' Length 2 covers the single 16-bit reqCode. The upload request builder below uses the
            ' same layout.
            pdu += CByte(2)
            pdu += reqCode
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EzsqUpLoadRequestReq(ByRef pdu As PduData, ByVal reqCode As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_EZSQ_UPLOAD_REQUEST
            pdu += CByte(2)
            pdu += reqCode
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EzsqEepromRequestReq(ByRef pdu As PduData, ByVal reqCode As UInt16, ByVal reqParam As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_EZSQ_EEPROM_REQUEST
            ' Length 4 covers reqCode and reqParam, two bytes each.
            pdu += CByte(4)
            pdu += reqCode
            pdu += reqParam
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_EzsqPasswordSettingReq(ByRef pdu As PduData, ByVal pwCtlCode As Byte, ByVal password As String) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_EZSQ_PASSWORD_SETTING
            ' Declares 9 following bytes: the one-byte control code and 8 password bytes from the
            ' hex text.
            pdu += CByte(9)
            pdu += pwCtlCode
            pdu += password
            ' Applies the same whole-list size check as the download request, here 11 bytes. Any
            ' other size returns False without logging.
            If pdu.Count <> 11 Then
                Exit Try
            End If
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_TraceGetTraceData(ByRef pdu As PduData, ByVal ctrlField As Byte, ByVal readAddr As UInt16, ByVal maxLen As Byte) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_TRACE_GET_TRACEDATA
            ' Length 4 covers ctrlField (1), readAddr (2) and maxLen (1). readAddr is sent as
            ' given, without the 1-based to 0-based shift the Modbus builders apply.
            pdu += CByte(4)
            pdu += ctrlField
            pdu += readAddr
            pdu += maxLen
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function

    Public Function MakePduReq_TraceDeleteTraceData(ByRef pdu As PduData, ByVal delLen As UInt16) As Boolean
        Dim result As Boolean = False
        Try
            pdu += FUNCCODE_TRACE_DELETE_TRACEDATA
            ' Length 2 covers the 16-bit delLen.
            pdu += CByte(2)
            pdu += delLen
            pdu.objectCount = 0
            result = True
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            result = False
        End Try
        Return result
    End Function
#End Region
End Module
