'-----------------------------------------------------------------------
'   Modbus Protocol定数宣言(機能コード)
'-----------------------------------------------------------------------
Friend Module ModbusConst
    Friend Const TCPPORT_MODBUS_TCP As UShort = 502                 '!< MODBUS/TCP Well Known Port Number
    Friend Const PROTOCOLID_MODBUS_TCP As UShort = &H0              '!< MODBUS/TCP Protocol Identifier
    ''' <summary>
    ''' Modbus/TCP unit identifiers: 0 is the broadcast address and 0xFF addresses the TCP device
    ''' itself. Values 1 to 247 (0x01 to 0xF7) reach a slave behind a gateway.
    ''' </summary>
    Friend Const UNITID_BROADCAST As Byte = &H0                      ' _
    Friend Const UNITID_DIRECT As Byte = &HFF                        '  _
    Friend Const UNITID_OVERGW_MIN As Byte = &H1                     '   _ Unit Identifier
    Friend Const UNITID_OVERGW_MAX As Byte = &HF7                    '  _
                                                                     ' _
    '-----------------------------------------------------------------------
    '   Modbus Protocol定数宣言( MBPDU &　MBAP )
    '-----------------------------------------------------------------------
    Friend Const MAXLEN_MBPDU As Integer = 253                      '!< Modbus Protocol Data Unit max length.
    Friend Const LEN_MBAP As Integer = &H7                          '!< Modbus Protocol Application Header length. ' _This constant must be same with TcpChannel's LEN_MBAP
    ''' <summary>
    ''' Header layout: transaction ID (2 bytes), protocol ID (2), length (2), unit ID (1). So 0, 2
    ''' and 4 step by two, the unit ID sits at 6, and the PDU begins at 7, the same as LEN_MBAP.
    ''' </summary>
    Friend Const OFFSET_TRANSACTION_ID As Integer = &H0             ' _
    Friend Const OFFSET_PROTOCOL_ID As Integer = &H2                '  _
    ''' <summary>
    ''' The length field counts the unit ID plus the PDU, so it is at most 1 + 253 = 254.
    ''' </summary>
    Friend Const OFFSET_FOLLOWLENGTH As Integer = &H4               '   _   Modbus Protocol Application Header
    Friend Const OFFSET_UNITID As Integer = &H6                     '  _
    Friend Const OFFSET_MBPDU As Integer = &H7                      ' _
                                                                    ' _
    '-----------------------------------------------------------------------
    '   Modbus Protocol定数宣言(機能コード)
    '-----------------------------------------------------------------------
    'Standard Functoin Code
    Friend Const FUNCCODE_READ_COILS As Byte = &H1                  '!< function code of READ_COILS(1)
    Friend Const FUNCCODE_READ_DISCRETE_INPUTS As Byte = &H2        '!< function code of READ_DISCRETE_INPUTS(2)
    Friend Const FUNCCODE_READ_HOLDING_REGISTERS As Byte = &H3      '!< function code of READ_HOLDINGREGISTERS(3)
    Friend Const FUNCCODE_READ_INPUT_REGISTERS As Byte = &H4        '!< function code of READ_INPUTREGISTERS(4)
    Friend Const FUNCCODE_WRITE_SINGLE_COIL As Byte = &H5           '!< function code of WRITE_SINGLE_COIL(5)
    Friend Const FUNCCODE_WRITE_SINGLE_REGISTER As Byte = &H6       '!< function code of WRITE_SINGLE_REGISTER(6)
    Friend Const FUNCCODE_READ_EXCEPTION_STATUS As Byte = &H7       '!< function code of READ_EXCEPTION_STATUS(7)
    Friend Const FUNCCODE_DIAGNOSTICS As Byte = &H8                 '!< function code of DIAGNOSTICS(8)
    Friend Const FUNCCODE_GET_COMM_EVENT_COUNTER As Byte = &HB      '!< function code of GET_COMM_EVENT_COUNTER(11)
    Friend Const FUNCCODE_GET_COMM_EVENT_LOG As Byte = &HC          '!< function code of GET_COMM_EVENT_LOG(12)
    Friend Const FUNCCODE_WRITE_MULTIPLE_COILS As Byte = &HF        '!< function code of WRITE_MULTIPLE_COILS(15)
    Friend Const FUNCCODE_WRITE_MULTIPLE_REGISTERS As Byte = &H10   '!< function code of WRITE_MULTIPLEREGISTERS(16)
    Friend Const FUNCCODE_REPORT_SLAVE_ID As Byte = &H11            '!< function code of REPORT_SLAVEID(17)
    Friend Const FUNCCODE_READ_FILE_RECORD As Byte = &H14           '!< function code of READ_FILE_RECORD(20)
    Friend Const FUNCCODE_WRITE_FILE_RECORD As Byte = &H15          '!< function code of WRITE_FILE_RECORD(21)
    Friend Const FUNCCODE_MASK_WRITE_REGISTER As Byte = &H16        '!< function code of MASK_WRITE_REGISTER(22)
    Friend Const FUNCCODE_READ_WRITE_MULTIPLE_REGISTERS As Byte = &H17  '!< function code of READ_WRITE_MULTILPE_REGISTERS(23)
    Friend Const FUNCCODE_READ_FIFO_QUEUE As Byte = &H18                '!< function code of READ_FIFO_QUEUE(24)
    Friend Const FUNCCODE_ENCAPSULATED_INTERFACE_TRANSPORT As Byte = &H2B   '!< function code of  ENCAPSULATED_INTERFACE_TRANSPORT(43)

    'Original Function Code
    Friend Const FUNCCODE_EZSQ_DOWNLOAD_READY As Byte = &H64        '!< function code of  EZSQ DOWNLOAD READ (100)
    Friend Const FUNCCODE_EZSQ_DOWNLOAD_REQUEST As Byte = &H41      '!< function code of  EZSQ DOWNLOAD (65)
    Friend Const FUNCCODE_EZSQ_UPLOAD_READY As Byte = &H42          '!< function code of  EZSQ UPLOAD READ (66)
    Friend Const FUNCCODE_EZSQ_UPLOAD_REQUEST As Byte = &H43        '!< function code of  EZSQ UPLOAD (67)
    Friend Const FUNCCODE_EZSQ_EEPROM_REQUEST As Byte = &H46        '!< function code of  EZSQ EEPROM (70)
    Friend Const FUNCCODE_EZSQ_PASSWORD_SETTING As Byte = &H67      '!< function code of  PASSWORD (103)
    Friend Const FUNCCODE_TRACE_GET_TRACEDATA As Byte = &H69        ''!< function code of GET_TRACEDATA (105)
    Friend Const FUNCCODE_TRACE_DELETE_TRACEDATA As Byte = &H6A     ''!< function code of DELETE_TRACEDATA (106)

    'Function Option
    Friend Const FUNCOPT_EXCEPTION As Byte = &H80                   ' error flag if set function code MSB.

    'Modvus Encapsulized code
    'MEI Type
    Friend Const MEITYPE_CANOPEN_GENERAL_REFERENCE As Byte = &HD     ' Type CAN_OPEN GENERAL REFERENCE(13)
    Friend Const MEITYPE_READ_DEVICE_IDENTIFICATION As Byte = &HE   'Read Device Identificaiton(14)

End Module
