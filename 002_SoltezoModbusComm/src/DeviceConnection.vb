''' <summary>
''' One device DTM's connection through a channel: its address, its callback and the tasks that
''' connect, exchange and disconnect, each answering the device DTM through its
''' IFdtCommunicationEvents. Requests go out as Modbus RTU frames, [MessageHeaderByte][slave
''' address][PDU][CRC-16], the slave address being the last part of SlaveAddress.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class DeviceConnection

    Private mChannel As IChannel
    Private mTraceChannel As IHITInvTraceChannel

    Friend Property DeviceSystemTag As String
    Friend Property SlaveAddress As String
    Friend Property FdtCommunicationEvents As Jigfdt.Fdt100.IFdtCommunicationEvents
    Friend Property MessageHeaderByte As Byte()
    Friend Property ConnectedDtmParameter As DtmParameter
    Friend ReadOnly Property CommunicationReference As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' Held for each exchange, so the exchanges of this connection do not interleave.
    ''' </summary>
    Friend ReadOnly Property TransResourceLock As New Threading.AutoResetEvent(True)

    Friend Sub New(ByVal channel As IChannel, ByVal traceChannel As IHITInvTraceChannel)
        mChannel = channel
        mTraceChannel = traceChannel
    End Sub

    ''' <summary>
    ''' Drops the connection at once and tells the device DTM.
    ''' </summary>
    Friend Sub Abort()
        Dim response As String = Nothing
        mChannel.Disconnect(Me, response, False)
        If FdtCommunicationEvents IsNot Nothing Then FdtCommunicationEvents.OnAbort(CommunicationReference)
    End Sub

    Friend Sub Connect(ByVal invokeId As String, ByVal args As Object)
        Dim response As String = Nothing
        mChannel.Connect(Me, response)
        FdtCommunicationEvents.OnConnectResponse(invokeId, response)
    End Sub

    Friend Sub Disconnect(ByVal invokeId As String, ByVal args As Object)
        Dim response As String = Nothing
        mChannel.Disconnect(Me, response, False)
        FdtCommunicationEvents.OnDisconnectResponse(invokeId, response)
    End Sub

    Friend Sub Transaction(ByVal invokeId As String, ByVal args As Object)
        FdtCommunicationEvents.OnTransactionResponse(invokeId, Exchange(CType(args, PduData)))
    End Sub

    ''' <summary>
    ''' The scan's probe: connects, answers each request as a transaction would, and disconnects.
    ''' Nothing when the connection cannot be made.
    ''' </summary>
    Friend Function TransactionForScan(ByVal invokeId As String, ByVal requests As PduData()) As String()
        Dim response As String = Nothing
        If Not mChannel.Connect(Me, response) Then Return Nothing
        Try
            Return requests.Select(Function(request) Exchange(request)).ToArray()
        Finally
            mChannel.Disconnect(Me, response, False)
        End Try
    End Function

    ''' <summary>
    ''' A private request: its first byte is the request type (ChannelUsbImpl.UsbRequestType), the
    ''' rest its data: the request code for a vendor request, the bytes to send for a data
    ''' request, whose reply is read back, and nothing for starting and stopping the background
    ''' transfer.
    ''' </summary>
    Friend Sub TransactionPrivate(ByVal invokeId As String, ByVal args As Object)
        Dim request As Byte() = CType(args, Byte())
        Dim type As Integer = request(0)
        Dim payload As Byte() = request.Skip(1).ToArray()
        Dim errorResp As String = Nothing
        Dim response As String
        TransResourceLock.WaitOne()
        Try
            If Not mChannel.SendPrivate(Me, type, If(type = ChannelUsbImpl.UsbRequestType.VendorRequest, CObj(payload(0)), payload), errorResp) Then
                response = If(String.IsNullOrEmpty(errorResp), mChannel.MakeCommErrResponse(Me, CommunicationErrorArgs.ErrDeviceNotFound), errorResp)
            ElseIf type = ChannelUsbImpl.UsbRequestType.DataRequest Then
                Dim reply As Byte() = Nothing
                response = If(mChannel.ReceivePrivate(Me, 64, reply, errorResp), mChannel.MakeCommResponsePrivate(Me, reply), errorResp)
            Else
                response = mChannel.MakeCommResponsePrivate(Me, Nothing)
            End If
        Catch ex As UnplugedException
            response = errorResp
        Finally
            TransResourceLock.Set()
        End Try
        FdtCommunicationEvents.OnTransactionResponse(invokeId, response)
    End Sub

    ''' <summary>
    ''' Sends one request and turns the drive's reply into the channel's response, or into a
    ''' CommunicationError frame.
    ''' </summary>
    Private Function Exchange(ByVal request As PduData) As String
        Dim errorResp As String = Nothing
        TransResourceLock.WaitOne()
        Try
            If Not mChannel.Send(Me, Frame(request.ToArray()), errorResp) Then
                Return If(String.IsNullOrEmpty(errorResp), mChannel.MakeCommErrResponse(Me, CommunicationErrorArgs.ErrDeviceNotFound), errorResp)
            End If
            Dim data As Byte() = Nothing
            If Not mChannel.Receive(Me, data, errorResp) Then Return errorResp
            Dim pdu As Byte() = Unframe(data, request)
            If pdu Is Nothing Then Return mChannel.MakeCommErrResponse(Me, CommunicationErrorArgs.ErrDataFormatFault)
            Return mChannel.MakeCommResponse(Me, pdu, request)
        Catch ex As UnplugedException
            Return errorResp
        Finally
            TransResourceLock.Set()
        End Try
    End Function

    ''' <summary>
    ''' The Modbus address of the drive: the last "/" part of SlaveAddress.
    ''' </summary>
    Private ReadOnly Property SlaveAddressByte As Byte
        Get
            Return Byte.Parse(SlaveAddress.Substring(SlaveAddress.LastIndexOf("/"c) + 1))
        End Get
    End Property

    Private ReadOnly Property HeaderLength As Integer
        Get
            Return If(MessageHeaderByte Is Nothing, 0, MessageHeaderByte.Length)
        End Get
    End Property

    ''' <summary>
    ''' [MessageHeaderByte][slave address][PDU][CRC-16 low byte, high byte].
    ''' </summary>
    Friend Function Frame(ByVal pdu As Byte()) As Byte()
        Dim message As New List(Of Byte)
        If MessageHeaderByte IsNot Nothing Then message.AddRange(MessageHeaderByte)
        message.Add(SlaveAddressByte)
        message.AddRange(pdu)
        Dim crc As UShort = Crc16(message, HeaderLength, message.Count - HeaderLength)
        message.Add(CByte(crc And &HFF))
        message.Add(CByte(crc >> 8))
        Return message.ToArray()
    End Function

    ''' <summary>
    ''' The reply PDU of a received frame, its length taken from its function code; Nothing when
    ''' the frame is cut short or its CRC is wrong. Bytes after the frame are ignored.
    ''' </summary>
    Friend Function Unframe(ByVal data As Byte(), ByVal request As PduData) As Byte()
        Dim start As Integer = HeaderLength + 1
        If data Is Nothing OrElse data.Length < start + 2 Then Return Nothing
        Dim length As Integer
        Select Case data(start)
            Case Is >= FUNCOPT_EXCEPTION : length = 2
            Case FUNCCODE_READ_COILS, FUNCCODE_READ_DISCRETE_INPUTS, FUNCCODE_READ_HOLDING_REGISTERS, FUNCCODE_READ_INPUT_REGISTERS : length = 2 + data(start + 1)
            Case FUNCCODE_WRITE_SINGLE_COIL, FUNCCODE_WRITE_SINGLE_REGISTER, FUNCCODE_WRITE_MULTIPLE_COILS, FUNCCODE_WRITE_MULTIPLE_REGISTERS : length = 5
            Case FUNCCODE_DIAGNOSTICS : length = request.Count
            Case FUNCCODE_ENCAPSULATED_INTERFACE_TRANSPORT
                length = 7
                For index As Integer = 1 To If(data.Length > start + 6, data(start + 6), 0)
                    If data.Length <= start + length + 1 Then Return Nothing
                    length += 2 + data(start + length + 1)
                Next
            Case Else : Return Nothing
        End Select
        If data.Length < start + length + 2 Then Return Nothing
        Dim crc As UShort = Crc16(data, HeaderLength, length + 1)
        If data(start + length) <> (crc And &HFF) OrElse data(start + length + 1) <> (crc >> 8) Then Return Nothing
        Dim pdu(length - 1) As Byte
        Array.Copy(data, start, pdu, 0, length)
        Return pdu
    End Function

    ''' <summary>
    ''' Modbus RTU's CRC-16 (polynomial &amp;HA001, initial &amp;HFFFF) of count bytes from start.
    ''' </summary>
    Friend Shared Function Crc16(ByVal bytes As IList(Of Byte), ByVal start As Integer, ByVal count As Integer) As UShort
        Dim crc As Integer = &HFFFF
        For index As Integer = start To start + count - 1
            crc = crc Xor bytes(index)
            For bit As Integer = 1 To 8
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return CUShort(crc)
    End Function

End Class
