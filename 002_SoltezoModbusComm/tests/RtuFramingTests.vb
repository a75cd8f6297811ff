''' <summary>
''' The rules the USB jobs rest on: RTU framing and its CRC, and the responses MakeCommResponse
''' builds from a reply PDU.
''' </summary>
Public Class RtuFramingTests

    ''' <summary>
    ''' The DTM's USB channel. The constructor loop keeps the last channel the DTM lists.
    ''' </summary>
    Private ReadOnly mChannel As ChannelUsbImpl
    Private ReadOnly mConnection As DeviceConnection

    Public Sub New()
        Dim dtm As CommMainImpl = New TestFrame().NewDtm(1)
        For Each channel As ChannelUsbImpl In dtm.GetChannels()
            mChannel = channel
        Next
        ' The connection takes its framing from the header bytes A5 5A. The frame test below shows
        ' address byte 1, which matches the final part of the slave address.
        mConnection = New DeviceConnection(mChannel, mChannel) With {.SlaveAddress = "6699/1/000000000001/1", .DeviceSystemTag = "c1", .MessageHeaderByte = {&HA5, &H5A}}
    End Sub

    Private Shared Function NewRequest(ByVal ParamArray bytes() As Byte) As PduData
        Dim pdu As New PduData()
        ' PduData's + operator appends the bytes to the PDU.
        pdu += bytes
        Return pdu
    End Function

    <Fact>
    Public Sub FrameCarriesHeaderAddressPduAndCrcLowByteFirst()
        ' The frame is the header, then address 1, then the PDU, then the CRC. The CRC covers only
        ' the address and the PDU: Crc16 of 01 03 00 00 00 01 is &H0A84, sent low byte first as 84
        ' 0A.
        Assert.Equal(New Byte() {&HA5, &H5A, 1, 3, 0, 0, 0, 1, &H84, &HA}, mConnection.Frame({3, 0, 0, 0, 1}))
        ' Crc16 takes a buffer, a start offset and a count. The header is outside the range it is
        ' given.
        Assert.Equal(&HA84US, DeviceConnection.Crc16({1, 3, 0, 0, 0, 1}, 0, 6))
    End Sub

    <Fact>
    Public Sub UnframeTakesThePduByItsFunctionCodeAndChecksTheCrc()
        ' The reply's byte count 2 sets the PDU length: function, count, two data bytes, then CRC
        ' 85 4E. Unframe must ignore the three trailing zeros.
        Dim reply As Byte() = {&HA5, &H5A, 1, 3, 2, &H53, &H58, &H85, &H4E, 0, 0, 0}
        Assert.Equal(New Byte() {3, 2, &H53, &H58}, mConnection.Unframe(reply, NewRequest(3, 0, 0, 0, 1)))
        ' Changing a data byte breaks the CRC, so Unframe gives Nothing.
        reply(6) = &H59
        Assert.Null(mConnection.Unframe(reply, NewRequest(3, 0, 0, 0, 1)))
        ' The byte count says 4, but only two data bytes and no CRC follow, so the reply is too
        ' short.
        Assert.Null(mConnection.Unframe({&HA5, &H5A, 1, 3, 4, &H53, &H58}, NewRequest(3, 0, 0, 0, 2)))
        ' Function &H44 has no known layout, so no PDU length can be judged.
        Assert.Null(mConnection.Unframe({&HA5, &H5A, 1, &H44, 0, 0}, NewRequest(&H44)))
    End Sub

    <Theory>
    <InlineData("010105", 3, "ReadCoilsRsp", "multipleCoilValues=""101""")>
    <InlineData("0102FF", 9, "CommunicationError", "errorCode=""12ff""")>
    <InlineData("030400", 0, "CommunicationError", "communicationError=""ErrDataFormatFault""")>
    <InlineData("0800000A0B", 2, "DiagnosticsRsp", "diagnosticsData=""0a0b""")>
    <InlineData("0800000A", 2, "CommunicationError", "communicationError=""ErrDataFormatFault""")>
    <InlineData("2B0E01010000010003414243", 0, "ReadDeviceIdentificationRsp", "objectValue=""414243""")>
    <InlineData("2B0E0101000001000541", 0, "CommunicationError", "ErrDataFormatFault")>
    <InlineData("9002", 0, "ModbusExceptionRsp", "modbusService=""WriteMultipleRegisters"" modbusExceptionCode=""02""")>
    <InlineData("83", 0, "CommunicationError", "ErrDataFormatFault")>
    <InlineData("44", 0, "CommunicationError", "errorCode=""44""")>
    Public Sub ResponsesFollowTheFunctionCode(ByVal pdu As String, ByVal objectCount As Integer, ByVal element As String, ByVal attribute As String)
        ' objectCount is the number of coils the request asked for. For example, 3 coils with data
        ' byte 05 give "101", while 9 coils need two bytes but "0102FF" has only one. 9002 is
        ' function &H10 with the exception bit &H80 and code 02. A lone 83 lacks its exception
        ' code.
        Dim request As New PduData()
        request.objectCount = objectCount
        Dim bytes As Byte() = Enumerable.Range(0, pdu.Length \ 2).Select(Function(i) Convert.ToByte(pdu.Substring(i * 2, 2), 16)).ToArray()
        Dim response As String = mChannel.MakeCommResponse(mConnection, bytes, request)
        ' The "fdt:" prefix is removed so the element name matches with or without it.
        Assert.Contains("<" & element & " ", response.Replace("fdt:", ""))
        Assert.Contains(attribute, response)
    End Sub

    <Fact>
    Public Sub WriteRepliesMustEchoTheWholeRequest()
        ' A write reply must repeat the request exactly. Changing one byte of the value or of the
        ' address makes it a data format fault.
        Dim request As PduData = NewRequest(6, 0, 4, &H12, &H34)
        Assert.Contains("<WriteSingleRegisterRsp ", mChannel.MakeCommResponse(mConnection, {6, 0, 4, &H12, &H34}, request))
        Assert.Contains("ErrDataFormatFault", mChannel.MakeCommResponse(mConnection, {6, 0, 4, &H12, &H35}, request))
        Assert.Contains("ErrDataFormatFault", mChannel.MakeCommResponse(mConnection, {6, 0, 5, &H12, &H34}, request))
    End Sub

End Class
