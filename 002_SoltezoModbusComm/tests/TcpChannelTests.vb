Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the Modbus TCP drive stand-in on the loopback address at the Modbus TCP port, unit 1.
''' </summary>
Public Class TcpDrive
    Implements IDisposable

    Private ReadOnly mProcess As Process

    Public Sub New()
        mProcess = Process.Start(New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tcpdrive"), "127.0.0.1 502 1") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        mProcess.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mProcess.Kill()
    End Sub
End Class

''' <summary>
''' Modbus TCP through ChannelTcpImpl, as the frame reaches it, on the TCP drive stand-in, and the
''' rules it rests on.
''' </summary>
Public Class TcpChannelTests
    Implements IClassFixture(Of TcpDrive)

    Private ReadOnly mFrame As New TestFrame()
    Private ReadOnly mDtm As CommMainImpl
    Private ReadOnly mChannel As ChannelTcpImpl

    ''' <summary>
    ''' The fixture argument is unused. Taking it makes xUnit start the drive once, before the first
    ''' test of this class.
    ''' </summary>
    Public Sub New(ByVal drive As TcpDrive)
        mDtm = mFrame.NewDtm(3)
        For Each channel As ChannelTcpImpl In mDtm.GetChannels()
            mChannel = channel
        Next
    End Sub

    Private Function AddChild(ByVal tag As String, ByVal port As Integer, ByVal unit As Integer) As TestChild
        ' A TCP child gets the address, port and unit as separate parts. The linked slave address
        ' joins them with slashes.
        Dim child As New TestChild(tag, "tcp", "127.0.0.1", port.ToString(), unit.ToString())
        mFrame.Children(tag) = child
        mChannel.OnAddChild(tag)
        Return child
    End Function

    Private Function Connect(ByVal child As TestChild) As String
        Assert.True(mChannel.ConnectRequest(child, "connect", CommMainImpl.ModbusTCPUuid, child.ConnectFrame()))
        Return child.Take()
    End Function

    <Fact>
    Public Sub ChildrenAndTheChannelNameModbusTcp()
        ' The TCP channel's path is the DTM name plus CH.TCP, whatever the children's addresses
        ' are.
        Assert.Equal("DTM1/CH.TCP", mChannel.GetChannelPath())
        Assert.Contains("busCategory=""" & CommMainImpl.ModbusTCPUuid & """ busCategoryName=""Modbus TCP""", mChannel.GetSupportedProtocols())
        Assert.True(mChannel.ValidateAddChild("t1"))
        AddChild("t1", 502, 1)
        Assert.Equal("127.0.0.1/502/1", mChannel.LinkedDtmList("t1").SlaveAddress)
        Assert.True(mChannel.ValidateRemoveChild("t1"))
        mChannel.OnRemoveChild("t1")
        Assert.Empty(mChannel.LinkedDtmList)
    End Sub

    <Fact>
    Public Sub TransactionsReconnectAndRefusals()
        mDtm.SetCommunication(Nothing)
        Dim child As TestChild = AddChild("t1", 502, 1)
        Assert.Contains("<ConnectResponse ", Connect(child))
        Dim twin As TestChild = AddChild("t2", 502, 1)
        ' A second child with the same address, port and unit is refused, and the frame gets an
        ' error message.
        Assert.False(mChannel.ConnectRequest(twin, "connect", CommMainImpl.ModbusTCPUuid, twin.ConnectFrame()))
        Assert.Contains("Slave address conflicance is detected", mFrame.WaitFor("OnErrorMessage"))
        Assert.Contains("registerValues=""53580100""", child.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""1"" quantity=""2""/>"))
        Assert.Contains("<WriteMultipleCoilsRsp ", child.Transact(mChannel, "<WriteMultipleCoilsReq outputAddress=""2"" multipleCoilValues=""11""/>"))
        ' Writing coils 2 and 3 to 1, then reading coils 1 to 4, gives 0, 1, 1, 0.
        Assert.Contains("multipleCoilValues=""0110""", child.Transact(mChannel, "<ReadCoilsReq startAddress=""1"" quantity=""4""/>"))
        ' A private request sends its hex bytes unchanged, and the reply bytes come back as hex in
        ' privateResponse.
        Assert.Contains("privateResponse=""0103025358854E""", child.Transact(mChannel, "<PrivateModbusReq privateRequest=""02010300000001840A""/>"))
        Assert.Contains("modbusExceptionCode=""02""", child.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""65"" quantity=""1""/>"))
        Assert.True(mChannel.DisconnectRequest("d", child.RequestFrame("<DisconnectRequest/>")))
        Assert.Contains("<DisconnectResponse ", child.Take())
        ' After a disconnect, the same child can connect again and transact.
        Assert.Contains("<ConnectResponse ", Connect(child))
        Assert.Contains("registerValues=""5358""", child.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""1"" quantity=""1""/>"))
        mChannel.Abort(child.RequestFrame("<Abort/>"))
        Assert.Equal("OnAbort|" & child.CommunicationReference, child.Take())
        Assert.Empty(mChannel.OnlineDtmList)
    End Sub

    <Fact>
    Public Sub ADriveThatIsNotListeningGivesACommunicationError()
        mDtm.SetCommunication(Nothing)
        ' Nothing listens on port 1599. The connect is accepted, the response carries
        ' ErrDeviceNotFound, and the child is not left online.
        Dim child As TestChild = AddChild("t9", 1599, 1)
        Assert.Contains("communicationError=""ErrDeviceNotFound""", Connect(child))
        Assert.Empty(mChannel.OnlineDtmList)
    End Sub

    <Fact>
    Public Sub ScanFindsTheDriveInTheRange()
        For Each name As String In {"ScanStartIP", "ScanEndIP"}
            ' Start and end are the same address, so the scan tries only 127.0.0.1.
            Assert.True(mDtm.SetParameters("", CommMainImplTests.ChangedParameters(mDtm, name, "127.0.0.1")))
        Next
        mDtm.SetCommunication(Nothing)
        Assert.True(mChannel.ScanRequest("scan"))
        Assert.Contains("Scanning device on TCP|0|True", mFrame.WaitFor("OnProgress"))
        Dim response As String = mFrame.WaitFor("OnScanResponse|scan")
        ' The drive answers only unit 1, so the response has busAddress 1 and no busAddress 2.
        Assert.Contains("busAddress=""1""", response)
        Assert.Contains("<addr:ModbusTCP tcpAddress=""127.0.0.1"" tcpPort=""502"" slaveAddress=""1""/>", response)
        Assert.DoesNotContain("busAddress=""2""", response)
    End Sub

    <Fact>
    Public Sub ScanRangeCountsUpAcrossOctets()
        Assert.Equal({"10.0.0.254", "10.0.0.255", "10.0.1.0"}, ChannelTcpImpl.ScanAddresses("10.0.0.254", "10.0.1.0"))
        Assert.Equal({"127.0.0.1"}, ChannelTcpImpl.ScanAddresses("127.0.0.1", "127.0.0.1"))
        Assert.Empty(ChannelTcpImpl.ScanAddresses("10.0.0.2", "10.0.0.1"))
        Assert.Empty(ChannelTcpImpl.ScanAddresses("10.0.0.1", "::1"))
    End Sub

    <Fact>
    Public Sub MbapFramesAreWrittenAndParsed()
        ' MBAP layout: transaction id big-endian, protocol id 0, then length 6 for the unit byte
        ' and the five PDU bytes, then the unit and the PDU.
        Dim frame As New ModbusTcpFrame With {.transactionId = &H1234, .unitId = &H11, .pdu = {3, 0, &H6B, 0, 3}, .followLength = 6}
        Dim data As Byte() = frame.GetData()
        Assert.Equal(New Byte() {&H12, &H34, 0, 0, 0, 6, &H11, 3, 0, &H6B, 0, 3}, data)
        Dim parsed As ModbusTcpFrame = Nothing
        Dim used As Integer
        ' Two extra bytes follow the frame. Parse uses only 12 bytes and reports that count, so
        ' the caller can keep the rest.
        Dim longer As Byte() = data.Concat({0, 1}).ToArray()
        Assert.Equal(ModbusTcpFrame.MakeFrameFromData_Rslt.SUCCESS, ModbusTcpFrame.Parse(longer, longer.Length, parsed, used))
        Assert.Equal(12, used)
        Assert.Equal(&H1234US, parsed.transactionId)
        Assert.Equal(frame.pdu, parsed.pdu)
        ' Only 10 of the frame's 12 bytes are available, so Parse reports TOOSHORTDATA.
        Assert.Equal(ModbusTcpFrame.MakeFrameFromData_Rslt.TOOSHORTDATA, ModbusTcpFrame.Parse(data, 10, parsed, used))
        ' A length of 2 does not match the bytes that follow, and Parse reports INVALIDDATA rather
        ' than a shorter frame.
        data(5) = 2
        Assert.Equal(ModbusTcpFrame.MakeFrameFromData_Rslt.INVALIDDATA, ModbusTcpFrame.Parse(data, data.Length, parsed, used))
    End Sub

    ''' <summary>
    ''' The reply the manager holds for a unit's transaction, waited for up to two seconds;
    ''' Nothing when none comes.
    ''' </summary>
    Private Shared Function Reply(ByVal manager As ModbusTcpConManager, ByVal port As UShort, ByVal unit As Byte, ByVal transactionId As UShort) As ModbusTcpFrame
        ' Polls up to 100 times at 20 ms, about two seconds in total.
        For attempt As Integer = 1 To 100
            Dim answer As ModbusTcpFrame = manager.GetRecvFrame("127.0.0.1", port, unit, transactionId)
            If answer IsNot Nothing Then Return answer
            Threading.Thread.Sleep(20)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub RepliesAreMatchedByTransactionAndUnitInAnyOrder()
        ' Port 0 lets the system pick a free port. The test's listener then plays the drive.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As UShort = CUShort(CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim manager As New ModbusTcpConManager()
        ' EstablishConnection registers the address and port. Connect then opens the socket within
        ' the timeout in milliseconds.
        Assert.True(manager.EstablishConnection("127.0.0.1", port))
        Assert.True(manager.Connect("127.0.0.1", port, 3000))
        Using peer As TcpClient = listener.AcceptTcpClient()
            For unit As Byte = 1 To 2
                ' Units 1 and 2 are sent with transaction ids 11 and 12.
                Dim request As New ModbusTcpFrame With {.transactionId = CUShort(10 + unit), .unitId = unit, .pdu = {3, 0, 0, 0, 1}, .followLength = 6}
                Assert.True(manager.BeginSendCommand("127.0.0.1", port, request))
            Next
            ' Two requests of 12 bytes each make 24 bytes. The loop is needed because Read may
            ' return fewer bytes than asked.
            Dim requests(23) As Byte
            Dim read As Integer = 0
            While read < 24
                read += peer.GetStream().Read(requests, read, 24 - read)
            End While
            ' A drive takes a moment to answer: the requests have gone out before the replies come.
            Threading.Thread.Sleep(100)
            ' The second request, at offset 12, is answered first. Each reply repeats the
            ' request's transaction id and unit and carries the unit as its value, so the PDU is
            ' {3, 2, 0, unit}.
            For Each at As Integer In {12, 0}
                Dim reply As Byte() = {requests(at), requests(at + 1), 0, 0, 0, 5, requests(at + 6), 3, 2, 0, requests(at + 6)}
                peer.GetStream().Write(reply, 0, reply.Length)
            Next
            For unit As Byte = 1 To 2
                Assert.Equal(New Byte() {3, 2, 0, unit}, Reply(manager, port, unit, CUShort(10 + unit)).pdu)
            Next
        End Using
        manager.ReleaseAllConnection()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub RequestsBeyondEightPendingWaitAndAreAnswered()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As UShort = CUShort(CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim manager As New ModbusTcpConManager()
        Assert.True(manager.EstablishConnection("127.0.0.1", port))
        Assert.True(manager.Connect("127.0.0.1", port, 3000))
        Using peer As TcpClient = listener.AcceptTcpClient()
            ' All ten requests are handed over at once. Any the manager holds back must still go
            ' out once earlier ones are answered.
            For unit As Byte = 1 To 10
                Assert.True(manager.BeginSendCommand("127.0.0.1", port, New ModbusTcpFrame With {.transactionId = unit, .unitId = unit, .pdu = {3, 0, 0, 0, 1}, .followLength = 6}))
            Next
            ' The peer answers whatever requests have come, a batch at a time.
            Dim requests As New List(Of Byte)
            Dim answered As Integer = 0
            ' Up to 25 passes of 200 ms. Each pass reads whatever bytes have arrived and answers
            ' every complete 12-byte request.
            For pass As Integer = 1 To 25
                If answered = 10 Then Exit For
                Threading.Thread.Sleep(200)
                Dim chunk(peer.Available - 1) As Byte
                If chunk.Length > 0 Then requests.AddRange(chunk.Take(peer.GetStream().Read(chunk, 0, chunk.Length)))
                While requests.Count >= 12
                    Dim reply As Byte() = {requests(0), requests(1), 0, 0, 0, 5, requests(6), 3, 2, 0, requests(6)}
                    peer.GetStream().Write(reply, 0, reply.Length)
                    requests.RemoveRange(0, 12)
                    answered += 1
                End While
            Next
            For unit As Byte = 1 To 10
                Dim answer As ModbusTcpFrame = Reply(manager, port, unit, unit)
                Assert.NotNull(answer)
                Assert.Equal(New Byte() {3, 2, 0, unit}, answer.pdu)
            Next
        End Using
        manager.ReleaseAllConnection()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub AConnectionIsMadeAfterARefusedOne()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As UShort = CUShort(CType(listener.LocalEndpoint, IPEndPoint).Port)
        ' The listener is stopped so that the first Connect to this port is refused. The port is
        ' then reopened for the second Connect.
        listener.Stop()
        Dim manager As New ModbusTcpConManager()
        Assert.True(manager.EstablishConnection("127.0.0.1", port))
        Assert.False(manager.Connect("127.0.0.1", port, 1000))
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' The same registered entry connects after a refusal, without another EstablishConnection.
        Assert.True(manager.Connect("127.0.0.1", port, 3000))
        manager.ReleaseAllConnection()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub ThePoolKeepsAConnectionUntilItsLastUnitGoes()
        Dim manager As New ModbusTcpConManager()
        ' Uses the tcpdrive listening on 502.
        Assert.True(manager.EstablishConnection("127.0.0.1", 502))
        Assert.True(manager.Connect("127.0.0.1", 502, 3000))
        Assert.True(manager.AddUnitID("127.0.0.1", 502, 1))
        Assert.True(manager.AddUnitID("127.0.0.1", 502, 2))
        manager.RemoveUnitID("127.0.0.1", 502, 1)
        ' Removing unit 1 leaves the connection in place for unit 2.
        Assert.True(manager.IsConnectedUnitID("127.0.0.1", 502, 2))
        manager.RemoveUnitID("127.0.0.1", 502, 2)
        ' Removing the last unit drops the pooled connection, so adding a unit to it fails.
        Assert.False(manager.AddUnitID("127.0.0.1", 502, 2))
    End Sub

End Class
