''' <summary>
''' A serial line stand-in: a socat pty pair, the drive stand-in answering addresses 1 and 2 on
''' its far end. The DTM's end is Port.
''' </summary>
Public Class SerialLine
    Implements IDisposable

    ''' <summary>
    ''' The pty path is unique to each fixture under the temp folder, so parallel runs do not share
    ''' a port.
    ''' </summary>
    Public ReadOnly Port As String = IO.Path.Combine(IO.Path.GetTempPath(), "ttyDTM" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mDriveEnd As String = Port & "drive"
    Private ReadOnly mProcesses As New List(Of Process)

    Public Sub New()
        ' socat links two raw ptys with echo off: Port is for the DTM, and the drive end is for
        ' serialdrive.
        mProcesses.Add(Process.Start("socat", "pty,raw,echo=0,link=" & Port & " pty,raw,echo=0,link=" & mDriveEnd))
        ' Waits up to 100 × 20 ms = 2 s for the drive end's link to appear before the drive opens
        ' it.
        For attempt As Integer = 1 To 100
            If IO.File.Exists(mDriveEnd) Then Exit For
            Threading.Thread.Sleep(20)
        Next
        ' The serialdrive program is taken from the test output folder and given its pty and the
        ' addresses 1 and 2 to answer.
        Dim drive As New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "serialdrive"), mDriveEnd & " 1 2") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        mProcesses.Add(Process.Start(drive))
        ' Blocks until the drive prints its first line, which is taken as the sign that it is
        ' ready.
        mProcesses(1).StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running As Process In mProcesses
            running.Kill()
        Next
    End Sub
End Class

''' <summary>
''' Modbus RTU over a serial line through ChannelSerialImpl, as the frame reaches it, on the pty
''' stand-in.
''' </summary>
Public Class SerialChannelTests
    Implements IClassFixture(Of SerialLine)

    Private ReadOnly mFrame As New TestFrame()
    Private ReadOnly mLine As SerialLine
    Private ReadOnly mDtm As CommMainImpl
    Private ReadOnly mChannel As ChannelSerialImpl

    ''' <summary>
    ''' xUnit makes one SerialLine for the whole class, while each test gets a new frame, DTM and
    ''' channel.
    ''' </summary>
    Public Sub New(ByVal line As SerialLine)
        mLine = line
        mDtm = mFrame.NewDtm(2)
        ' Points the DTM's PortName at the pty before the channel is taken.
        Assert.True(mDtm.SetParameters("", CommMainImplTests.ChangedParameters(mDtm, "PortName", line.Port)))
        For Each channel As ChannelSerialImpl In mDtm.GetChannels()
            mChannel = channel
        Next
        mDtm.SetCommunication(Nothing)
    End Sub

    ''' <summary>
    ''' Connects a serial child with the given Modbus address. The ConnectResponse comes back
    ''' asynchronously and is read with Take.
    ''' </summary>
    Private Function Connected(ByVal tag As String, ByVal address As Integer) As TestChild
        Dim child As New TestChild(tag, "sl", address.ToString())
        mFrame.Children(tag) = child
        mChannel.OnAddChild(tag)
        Assert.True(mChannel.ConnectRequest(child, "connect", CommMainImpl.ModbusSLUuid, child.ConnectFrame()))
        Dim response As String = child.Take()
        Assert.Contains("<ConnectResponse ", response)
        Return child
    End Function

    <Fact>
    Public Sub ChildrenAndAPathThatFollowsPortName()
        ' The channel path is the DTM name plus the current PortName.
        Assert.Equal("DTM1/" & mLine.Port, mChannel.GetChannelPath())
        Dim child As New TestChild("s1", "sl", "2")
        mFrame.Children("s1") = child
        Assert.True(mChannel.ValidateAddChild("s1"))
        mChannel.OnAddChild("s1")
        ' The linked child's slave address is taken from its parameters, here "2".
        Assert.Equal("2", mChannel.LinkedDtmList("s1").SlaveAddress)
        mChannel.OnRemoveChild("s1")
        Assert.Empty(mChannel.LinkedDtmList)
        Dim saved As New IO.MemoryStream()
        ' The DTM is saved and loaded into a new one, and the loaded channel's path still follows
        ' the saved PortName.
        mDtm.Save(New Frame.FileStream(saved), True)
        saved.Position = 0
        Dim loaded As CommMainImpl = mFrame.NewDtm(0)
        loaded.Load(New Frame.FileStream(saved))
        For Each channel As Jigfdt.Fdt100.IFdtChannel In loaded.GetChannels()
            Assert.Equal("DTM1/" & mLine.Port, channel.GetChannelPath())
        Next
    End Sub

    <Fact>
    Public Sub TransactionsDisconnectAndAbort()
        Dim child As TestChild = Connected("s1", 1)
        Dim twin As New TestChild("s2", "sl", "1")
        ' A second child with address 1 on the same line is refused, and the frame gets an error
        ' message.
        Assert.False(mChannel.ConnectRequest(twin, "connect", CommMainImpl.ModbusSLUuid, twin.ConnectFrame()))
        Assert.Contains("Slave address conflicance is detected", mFrame.WaitFor("OnErrorMessage"))
        Assert.Contains("<WriteMultipleRegistersRsp ", child.Transact(mChannel, "<WriteMultipleRegistersReq outputAddress=""3"" registerValues=""00070008""/>"))
        ' Registers 1 to 3 are read. The third word, 0007, is the first value written at address 3
        ' in the line above.
        Assert.Contains("registerValues=""535801000007""", child.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""1"" quantity=""3""/>"))
        Assert.Contains("diagnosticsData=""0a0b""", child.Transact(mChannel, "<DiagnosticsReq diagnosticsSubFct=""0000"" diagnosticsData=""0A0B""/>"))
        ' For coil address 99 the drive answers exception 02, which is reported with the service
        ' name.
        Assert.Contains("modbusService=""WriteSingleCoil"" modbusExceptionCode=""02""", child.Transact(mChannel, "<WriteSingleCoilReq outputAddress=""99"" singleCoilValue=""1""/>"))
        Dim other As TestChild = Connected("s3", 2)
        ' A second child at address 2 shares the same line.
        Assert.Contains("registerValues=""5358""", other.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""1"" quantity=""1""/>"))
        Assert.True(mChannel.DisconnectRequest("d", child.RequestFrame("<DisconnectRequest/>")))
        Assert.Contains("<DisconnectResponse ", child.Take())
        ' Abort ends the other child's connection and reports OnAbort with its reference. After
        ' the disconnect, no child is left online.
        mChannel.Abort(other.RequestFrame("<Abort/>"))
        Assert.Equal("OnAbort|" & other.CommunicationReference, other.Take())
        Assert.Empty(mChannel.OnlineDtmList)
    End Sub

    <Fact>
    Public Sub ADriveThatDoesNotAnswerTimesOutAfterTheResponseTimeout()
        ' The response timeout is lowered to 300 ms. Connecting to address 9 still succeeds,
        ' because only the transaction waits for an answer.
        Assert.True(mDtm.SetParameters("", CommMainImplTests.ChangedParameters(mDtm, "ResponseTimeout", "300")))
        Dim child As TestChild = Connected("s9", 9)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Contains("communicationError=""ErrTimeOutGuardTime""", child.Transact(mChannel, "<ReadHoldingRegistersReq startAddress=""1"" quantity=""1""/>"))
        ' The upper bound of 3000 ms leaves room for a slow machine while showing that the wait
        ' follows the setting.
        Assert.InRange(watch.ElapsedMilliseconds, 300, 3000)
    End Sub

    <Fact>
    Public Sub APortThatDoesNotExistGivesACommunicationError()
        ' The request is accepted even though the port does not exist. The failure arrives in the
        ' response as ErrDeviceNotFound.
        Assert.True(mDtm.SetParameters("", CommMainImplTests.ChangedParameters(mDtm, "PortName", mLine.Port & "missing")))
        Dim child As New TestChild("s1", "sl", "1")
        mFrame.Children("s1") = child
        Assert.True(mChannel.ConnectRequest(child, "connect", CommMainImpl.ModbusSLUuid, child.ConnectFrame()))
        Assert.Contains("communicationError=""ErrDeviceNotFound""", child.Take())
    End Sub

    <Fact>
    Public Sub TheSerialParametersReachThePort()
        For Each setting As String() In {({"Baudrate", "19200"}), ({"Parity", "2"}), ({"DataLength", "7"}), ({"StopBit", "2"})}
            Assert.True(mDtm.SetParameters("", CommMainImplTests.ChangedParameters(mDtm, setting(0), setting(1))))
        Next
        Connected("s1", 1)
        ' stty reads the settings of the DTM's end, which the connect opened with the parameters
        ' set above.
        Dim stty As New ProcessStartInfo("stty", "-F " & mLine.Port & " -a") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim settings As String = Process.Start(stty).StandardOutput.ReadToEnd()
        ' A pty keeps the speed and the stop bits; it has no parity or character size to keep.
        Assert.Contains("speed 19200 baud", settings)
        Assert.Matches("(^|\s)cstopb(\s|$)", settings)
    End Sub

End Class
