Imports Jigfdt.Fdt100

''' <summary>
''' Modbus RTU over USB through ChannelUsbImpl, as the frame reaches it, on the USB driver
''' stand-in: drive 1 answers on device "6699/1/000000000001" at address 1, drive 2 on
''' "6699/1/000000000002" at address 3.
''' </summary>
Public Class UsbChannelTests

    Private Const Drive1 As String = "6699/1/000000000001"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own frame, DTM
    ''' and channel, with empty Calls and Events.
    ''' </summary>
    Private ReadOnly mFrame As New TestFrame()
    Private ReadOnly mDtm As CommMainImpl
    Private ReadOnly mChannel As ChannelUsbImpl

    ''' <summary>
    ''' NewDtm(1) initializes the DTM as its USB device type. SetCommunication(Nothing), the frame's
    ''' online call, comes before the channels are read, and the loop keeps the last channel given.
    ''' </summary>
    Public Sub New()
        mDtm = mFrame.NewDtm(1)
        mDtm.SetCommunication(Nothing)
        For Each channel As ChannelUsbImpl In mDtm.GetChannels()
            mChannel = channel
        Next
    End Sub

    ''' <summary>
    ''' The child enters the frame's Children, which GetDtmForSystemTag answers from, before the
    ''' channel hears its tag; ("c1", Drive1, 1) gives the address usb, Drive1, "1", "A55A".
    ''' </summary>
    Private Function AddChild(ByVal tag As String, ByVal slaveId As String, ByVal address As Integer) As TestChild
        Dim child As New TestChild(tag, "usb", slaveId, address.ToString(), "A55A")
        mFrame.Children(tag) = child
        mChannel.OnAddChild(tag)
        Return child
    End Function

    ''' <summary>
    ''' By the time Take returns, OnConnectResponse has stored the reference from the response, so
    ''' the assert checks that the ConnectResponse element itself carries that reference.
    ''' </summary>
    Private Function Connected(ByVal tag As String, ByVal slaveId As String, ByVal address As Integer) As TestChild
        Dim child As TestChild = AddChild(tag, slaveId, address)
        Assert.True(mChannel.ConnectRequest(child, "connect", CommMainImpl.ModbusUSBUuid, child.ConnectFrame()))
        Dim response As String = child.Take()
        Assert.Contains("<ConnectResponse communicationReference=""" & child.CommunicationReference & """", response)
        Return child
    End Function

    <Fact>
    Public Sub ChildrenAreLinkedUpTo32()
        ' Linking and unlinking one child leaves the list empty. Addresses 1 to 32 then fill the
        ' channel, the 33rd is refused with an error message, and PrepareToDelete returns False
        ' while those children stay linked.
        Assert.True(mChannel.ValidateAddChild("c0"))
        AddChild("c0", Drive1, 1)
        Assert.True(mChannel.ValidateRemoveChild("c0"))
        mChannel.OnRemoveChild("c0")
        Assert.Empty(mChannel.LinkedDtmList)
        For index As Integer = 1 To 32
            AddChild("c" & index, Drive1, index)
        Next
        Assert.False(mChannel.ValidateAddChild("c33"))
        Assert.Contains("The dtm is limitted in length", mFrame.Called("OnErrorMessage"))
        Assert.False(mDtm.PrepareToDelete())
    End Sub

    <Fact>
    Public Sub ConnectRefusesASecondChildAtTheSameAddress()
        ' With c1 connected at Drive1 address 1, both c2 at that address and c3 at address 2 of
        ' the same device are refused, and c1 cannot be removed while it is connected.
        Connected("c1", Drive1, 1)
        Dim sameAddress As TestChild = AddChild("c2", Drive1, 1)
        Assert.False(mChannel.ConnectRequest(sameAddress, "connect", CommMainImpl.ModbusUSBUuid, sameAddress.ConnectFrame()))
        Assert.Contains("Slave address conflicance is detected", mFrame.WaitFor("OnErrorMessage"))
        Dim sameDevice As TestChild = AddChild("c3", Drive1, 2)
        Assert.False(mChannel.ConnectRequest(sameDevice, "connect", CommMainImpl.ModbusUSBUuid, sameDevice.ConnectFrame()))
        Assert.False(mChannel.ValidateRemoveChild("c1"))
    End Sub

    <Fact>
    Public Sub TransactionsAreAnsweredFromTheDrivesTable()
        Dim child As TestChild = Connected("c1", Drive1, 1)
        ' The rows run in order on one drive and build on each other: register 5 reads back the
        ' 1234 written, and coils 1 to 7 read 0010101 from coil 3 set and coils 5 to 7 written as
        ' 101.
        Dim exchanges As String(,) = {
            {"<ReadHoldingRegistersReq startAddress=""1"" quantity=""2""/>", "<ReadHoldingRegistersRsp communicationReference=""@"" registerValues=""53580100""/>"},
            {"<WriteSingleRegisterReq outputAddress=""5"" singleRegister=""1234""/>", "<WriteSingleRegisterRsp communicationReference=""@"" />"},
            {"<ReadHoldingRegistersReq startAddress=""5"" quantity=""1""/>", "registerValues=""1234"""},
            {"<WriteMultipleRegistersReq outputAddress=""10"" registerValues=""00010002""/>", "<WriteMultipleRegistersRsp communicationReference=""@"" />"},
            {"<ReadHoldingRegistersReq startAddress=""10"" quantity=""2""/>", "registerValues=""00010002"""},
            {"<WriteSingleCoilReq outputAddress=""3"" singleCoilValue=""1""/>", "<WriteSingleCoilRsp communicationReference=""@"" />"},
            {"<WriteMultipleCoilsReq outputAddress=""5"" multipleCoilValues=""101""/>", "<WriteMultipleCoilsRsp communicationReference=""@"" />"},
            {"<ReadCoilsReq startAddress=""1"" quantity=""7""/>", "multipleCoilValues=""0010101"""},
            {"<DiagnosticsReq diagnosticsSubFct=""0000"" diagnosticsData=""0A0B""/>", "diagnosticsSubFct=""0000"" diagnosticsData=""0a0b"""},
            {"<ReadDeviceIdentificationReq readDeviceIdCode=""4"" objectId=""1""/>", "numberOfObjects=""1""/><IdentificationObject objectId=""1"" objectValue=""53582d4452495645""/>"},
            {"<PrivateModbusReq privateRequest=""0105""/>", "<PrivateModbusRsp communicationReference=""@"" privateResponse=""""/>"},
            {"<PrivateModbusReq privateRequest=""02A55A010300000001840A""/>", "privateResponse=""A55A0103025358854E"""},
            {"<ReadHoldingRegistersReq startAddress=""100"" quantity=""1""/>", "modbusService=""ReadHoldingRegisters"" modbusExceptionCode=""02"""}}
        For index As Integer = 0 To exchanges.GetLength(0) - 1
            ' "@" becomes the child's reference, and each response need only contain the expected
            ' text.
            Assert.Contains(exchanges(index, 1).Replace("@", child.CommunicationReference), child.Transact(mChannel, exchanges(index, 0)))
        Next
        ' Nothing answers at address 9 of the second device, yet the connect succeeds; only the
        ' transaction fails, with ErrTimeOutGuardTime under the child's tag.
        Dim silent As TestChild = Connected("c9", "6699/1/000000000002", 9)
        Assert.Contains("<fdt:CommunicationError tag=""c9"" communicationError=""ErrTimeOutGuardTime""", silent.Transact(mChannel, exchanges(0, 0)))
    End Sub

    <Fact>
    Public Sub DisconnectAndAbort()
        Dim child As TestChild = Connected("c1", Drive1, 1)
        Assert.True(mChannel.DisconnectRequest("d", child.RequestFrame("<DisconnectRequest/>")))
        Assert.Contains("<DisconnectResponse communicationReference=""" & child.CommunicationReference & """", child.Take())
        Assert.Empty(mChannel.OnlineDtmList)
        child = Connected("c1", Drive1, 1)
        Dim other As TestChild = Connected("c3", "6699/1/000000000002", 3)
        ' Only the aborted child's connection goes: the child hears OnAbort with its reference,
        ' OnlineDtmList, keyed by reference, keeps the other connection, and the dropped reference
        ' is refused.
        mChannel.Abort(child.RequestFrame("<Abort/>"))
        Assert.Equal("OnAbort|" & child.CommunicationReference, child.Take())
        Assert.Equal({other.CommunicationReference}, mChannel.OnlineDtmList.Keys)
        Assert.False(mChannel.TransactionRequest("t", child.RequestFrame("<ReadCoilsReq startAddress=""1"" quantity=""1""/>")))
        ' A frame without the FDT element aborts nothing.
        mChannel.Abort("<?xml version=""1.0""?><Abort/>")
        Assert.Equal({other.CommunicationReference}, mChannel.OnlineDtmList.Keys)
    End Sub

    <Fact>
    Public Sub TransactionWithoutAReferenceIsRefusedAtOnce()
        ' On a pool thread, a blocking channel shows as WaitAny timing out after 5 s rather than
        ' as a hung test; the ArgumentException arrives wrapped in the task's AggregateException,
        ' hence InnerException.
        Dim request As Threading.Tasks.Task(Of Boolean) = Threading.Tasks.Task.Run(Function() mChannel.TransactionRequest("t", CommunicationFrame("<ReadHoldingRegistersReq communicationReference="""" startAddress=""1"" quantity=""2""/>")))
        Assert.True(Threading.Tasks.Task.WaitAny({request}, 5000) = 0, "the request still runs")
        Assert.IsType(Of ArgumentException)(request.Exception.InnerException)
    End Sub

    <Fact>
    Public Sub DisconnectLeavesOtherDevicesConnections()
        Dim child As TestChild = Connected("c1", Drive1, 1)
        ' c1's slave address is Drive1 & "/1"; the lookalike's, "1" & Drive1 & "/1", ends with the
        ' same text, and disconnecting c1 must leave the lookalike in OnlineDtmList.
        Dim lookalike As New DeviceConnection(mChannel, mChannel) With {.SlaveAddress = "1" & Drive1 & "/1"}
        mChannel.OnlineDtmList.Add(lookalike.CommunicationReference, lookalike)
        Assert.True(mChannel.DisconnectRequest("d", child.RequestFrame("<DisconnectRequest/>")))
        child.Take()
        Assert.Equal({lookalike.CommunicationReference}, mChannel.OnlineDtmList.Keys)
    End Sub

    <Fact>
    Public Sub ScanListsTheDrivesAndStopsOnItsOwnId()
        Assert.True(mChannel.ScanRequest("scan1"))
        Assert.Contains("OnProgress|DTM1|Scanning device on USB|0|True", mFrame.WaitFor("OnProgress"))
        Dim response As String = mFrame.WaitFor("OnScanResponse|scan1")
        Assert.Contains("fdt:manufacturerId=""Soltezo"" fdt:deviceTypeId=""SX"" fdt:subDeviceType=""Standard"" busAddress=""1""", response)
        Assert.Contains("<addr:ModbusUSB slaveId=""" & Drive1 & """ slaveAddress=""1"" usbHeader=""A55A""/>", response)
        Assert.Contains("<addr:ModbusUSB slaveId=""6699/1/000000000002"" slaveAddress=""3"" usbHeader=""A55A""/>", response)
        Assert.True(mChannel.ScanRequest("scan2"))
        mFrame.WaitFor("OnProgress|DTM1|Scanning device on USB, address = 2")
        ' Asking for scan2 again while it is at address 2 still returns True, and its response
        ' then lacks the second drive at address 3.
        Assert.True(mChannel.ScanRequest("scan2"))
        response = mFrame.WaitFor("OnScanResponse|scan2")
        Assert.DoesNotContain("000000000002", response)
    End Sub

    <Fact>
    Public Sub ATracePackIsReadWholeInParts()
        Dim buffers As New InvTraceBuffManager()
        ' trace(8669) holds 8670 bytes. Read 1000 at a time, full parts would take nine reads, the
        ' ninth of 670 bytes, and last, the final part, must end with the 7.
        Dim trace(8669) As Byte
        trace(8669) = 7
        Assert.True(buffers.RegTraceInfo(trace, 0, trace.Length, False))
        Dim total As Integer = 0, last As Byte() = Nothing, endOfTrace As Boolean = False
        For part As Integer = 1 To 12
            total += buffers.ReadTraceInfoOrPackBuff(last, 1000, endOfTrace)
            If endOfTrace Then Exit For
        Next
        Assert.True(endOfTrace)
        Assert.Equal(8670, total)
        Assert.Equal(7, last(last.Length - 1))
    End Sub

    <Fact>
    Public Sub ChangedAddressIsUsedOnTheNextConnect()
        ' Address(2) is the bus address in the usb form. After the change the linked entry reads
        ' slaveId/3, and the next connect reaches the second drive at address 3.
        Dim child As TestChild = AddChild("c3", "6699/1/000000000002", 5)
        child.Address(2) = "3"
        mDtm.OnChildParameterChanged("c3")
        Assert.Equal("6699/1/000000000002/3", mChannel.LinkedDtmList("c3").SlaveAddress)
        Assert.True(mChannel.ConnectRequest(child, "connect", CommMainImpl.ModbusUSBUuid, child.ConnectFrame()))
        child.Take()
        Assert.Contains("registerValues=""5358""", child.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""1"" quantity=""1""/>"))
    End Sub

End Class
