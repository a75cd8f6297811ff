Imports System.Globalization
Imports Jigfdt.Fdt100

''' <summary>
''' The Modbus TCP channel. A child's address is its ModbusTCP user-defined bus, kept in
''' DeviceConnection.SlaveAddress as "tcpAddress/tcpPort/unit id". The connections go through
''' ModbusTcpConManager, set up from the DTM's TCP parameters when the channel opens; the RTU
''' frames DeviceConnection builds travel as MBAP frames, the slave address as the unit id.
''' </summary>
<ComClass()> _
Public Class ChannelTcpImpl
    Inherits ModbusChannel

    ''' <summary>
    ''' Scan item fields: {0} to {2} are the device type ids; {3} the unit id; {4} and {5} the
    ''' drive's IP address and port; {6} the variant list.
    ''' </summary>
    Private Const cScanResponseItem As String = "<hitdevice:HitDevice " _
& "fdt:manufacturerId=""{0}"" fdt:deviceTypeId=""{1}"" fdt:subDeviceType=""{2}"" busAddress=""{3}"">" _
& "<inf:BusInformation>" _
& "<inf:SlaveAddress slaveAddress=""{3}""/>" _
& "<inf:UserDefinedBus>" _
& "<addr:ModbusTCP tcpAddress=""{4}"" tcpPort=""{5}"" slaveAddress=""{3}""/>" _
& "</inf:UserDefinedBus>" _
& "</inf:BusInformation>" _
& "<fdt:DeviceTypeVariants>{6}</fdt:DeviceTypeVariants>" _
& "</hitdevice:HitDevice>"
    ''' <summary>
    ''' The system tag given to each probe connection that CheckDeviceModel creates during a scan.
    ''' </summary>
    Private Const cScanSystemTag As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' The channel's fixed name, used as the last part of the channel path; unlike the serial
    ''' channel, nothing here changes it.
    ''' </summary>
    Private mChannelTag As String = CommMainImpl.ChannelTCPName
    ''' <summary>
    ''' Filled once by the constructor; its devices, ID registers and scan patterns decide what
    ''' CheckDeviceModel reads and what MatchDevice accepts.
    ''' </summary>
    Private mTranslationTable As TcpIdTranslationTable
    ''' <summary>
    ''' Created by Open and replaced by each later Open; Close releases its connections but keeps
    ''' the object.
    ''' </summary>
    Private mManager As ModbusTcpConManager
    ''' <summary>
    ''' The reply each connection's last request got, keyed by communication reference.
    ''' </summary>
    Private mReplies As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Advanced under the mReplies lock in Send. The sum is taken as Integer before the Mod, so
    ''' 65535 wraps to 0 instead of overflowing.
    ''' </summary>
    Private mTransactionId As UShort = 0
    ''' <summary>
    ''' The invoke id of the running scan, or empty when none runs. ScanRequest compares against it
    ''' to tell a stop from a new scan, and ScanDevice clears it as its last step.
    ''' </summary>
    Private mScanning As String = String.Empty
    ''' <summary>
    ''' Polled by ScanDevice between addresses and by CheckDeviceModel between unit ids; set by a
    ''' repeated ScanRequest and by Close.
    ''' </summary>
    Private mScanStop As Boolean = False

    Friend Sub New(ByVal parent As CommMainImpl)
        MyBase.New(parent)
        mTranslationTable = New TcpIdTranslationTable
        ' The table's ID registers give the reads each scan probe makes, and its scan devices give
        ' the patterns the replies must match.
        mTranslationTable.Deserialize(DocTemplate.ReadXmlTextFile("TcpIdTranslationTable.xml"))
    End Sub

    Protected Overrides ReadOnly Property ProtocolId As String
        Get
            Return CommMainImpl.ModbusTCPUuid
        End Get
    End Property

    Protected Overrides ReadOnly Property ProtocolName As String
        Get
            Return CommMainImpl.ModbusTCPName
        End Get
    End Property

    Public Overrides Function GetChannelPath() As String
        ' The path is the DTM's system tag and the channel name joined by "/".
        Return mCommMainImpl.SystemTag & "/" & mChannelTag
    End Function

    ''' <summary>
    ''' The "tcpAddress/tcpPort/slaveAddress" of the ModbusTCP element under path in a document.
    ''' </summary>
    Private Function TcpAddress(ByVal document As String, ByVal schema As String, ByVal path As String) As String
        Return AttributeValue(document, schema, path & "/mb:ModbusTCP/@tcpAddress") & "/" & AttributeValue(document, schema, path & "/mb:ModbusTCP/@tcpPort") & "/" & AttributeValue(document, schema, path & "/mb:ModbusTCP/@slaveAddress")
    End Function

    Protected Overrides Function ChildAddress(ByVal fdtParameters As String) As String
        Return TcpAddress(fdtParameters, "DTMParameterSchema.xml", "//BusInformation/UserDefinedBus")
    End Function

    Friend Overrides Function ChildAddress(ByVal parameters As DtmParameter) As String
        ' A device without a user-defined TCP bus has no address on this channel.
        If parameters.UserDefinedBusTCP Is Nothing Then Throw New ArgumentException("fieldbusFrame.UserDefinedBus")
        ' Built in the same "ip/port/unit" form as TcpAddress, so addresses from parameters,
        ' parameter documents and connect requests compare equal.
        Return parameters.UserDefinedBusTCP.tcpAddress & "/" & parameters.UserDefinedBusTCP.tcpPort.ToString & "/" & parameters.UserDefinedBusTCP.slaveAddress.ToString
    End Function

    Protected Overrides Function ConnectAddress(ByVal fieldbusFrame As String) As String
        Return TcpAddress(fieldbusFrame, "HITModbusCommunicationSchema.xml", "//ConnectRequest")
    End Function

    ''' <summary>
    ''' Scans ScanStartIP to ScanEndIP; the same invoke id again stops the running scan.
    ''' </summary>
    Public Overrides Function ScanRequest(ByVal invokeId As String) As Boolean
        ' While a scan runs, the same invoke id stops it instead of starting a second scan; after
        ' ScanDevice clears mScanning, that id starts a fresh scan.
        If mScanning = invokeId Then
            mScanStop = True
            Return True
        End If
        ' Probing needs the connection manager that Open creates, so scanning is refused on a
        ' closed channel.
        If Not mIsOpened Then
            CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ScanNotAvailable)
            Return False
        End If
        mScanning = invokeId
        mScanStop = False
        Dim task As New SingleTask("Category:Scan")
        task.Argument = Me
        task.StrategyDelegate = AddressOf ScanDevice
        ' The scan runs on the thread manager's worker after any tasks queued before it, so
        ' ScanRequest returns at once.
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function

    ''' <summary>
    ''' Sets the connection manager up from the DTM's TCP parameters (timeouts in seconds, the
    ''' keep-alive interval in minutes).
    ''' </summary>
    Friend Overrides Function Open() As Boolean
        Dim parameter As DtmParameter = mCommMainImpl.Parameter
        mManager = New ModbusTcpConManager()
        ' These values are kept in seconds; Connect, Send and CheckDeviceModel multiply them by
        ' 1000 when they pass them on.
        mManager.connectTimeout = CInt(parameter.GetValue(DtmParameter.DtmConnectTimeoutName))
        mManager.sendTimeout = CInt(parameter.GetValue(DtmParameter.DtmSendTimeoutName))
        mManager.recvTimeout = CInt(parameter.GetValue(DtmParameter.DtmRecvTimeoutName))
        mManager.keepAliveEnable = CInt(parameter.GetValue(DtmParameter.DtmKeepAliveEnableName)) = EnumKeepAlive.Enable
        mManager.keepAliveInterval = CInt(parameter.GetValue(DtmParameter.DtmKeepAliveIntervalName))
        mIsOpened = True
        Return True
    End Function

    Friend Overrides Function Close() As Boolean
        ' A running scan ends at its next check of this flag and still reports what it found.
        mScanStop = True
        mIsOpened = False
        ' Close can come before any Open, when no manager exists yet.
        If mManager IsNot Nothing Then mManager.ReleaseAllConnection()
        OnlineDtmList.Clear()
        Return True
    End Function

    Private Shared Function Endpoint(ByVal conn As DeviceConnection, ByRef ip As String, ByRef port As UShort) As Byte
        Dim parts As String() = conn.SlaveAddress.Split("/"c)
        ip = parts(0)
        port = UShort.Parse(parts(1))
        Return Byte.Parse(parts(2))
    End Function

    Friend Overrides Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean
        Dim ip As String = Nothing, port As UShort
        Dim unit As Byte = Endpoint(conn, ip, port)
        ' The steps short-circuit in order: set up the drive's entry, connect within the timeout
        ' (5 s becomes 5000 ms), then register the unit id. Any failure falls through to the error
        ' below.
        If mManager.EstablishConnection(ip, port) AndAlso mManager.Connect(ip, port, mManager.connectTimeout * 1000) AndAlso mManager.AddUnitID(ip, port, unit) Then
            OnlineDtmList(conn.CommunicationReference) = conn
            response = ChannelUsbImpl.cConnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
            Return True
        End If
        ' Every failure is reported as device not found.
        response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
        Return False
    End Function

    ''' <summary>
    ''' The last unit id using a drive's connection releases it.
    ''' </summary>
    Friend Overrides Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean
        Dim ip As String = Nothing, port As UShort
        Dim unit As Byte = Endpoint(conn, ip, port)
        mManager.RemoveUnitID(ip, port, unit)
        OnlineDtmList.Remove(conn.CommunicationReference)
        response = ChannelUsbImpl.cDisconnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
        Return True
    End Function

    ''' <summary>
    ''' Sends an RTU frame, [unit id][PDU][CRC], as an MBAP frame and waits for the reply, which
    ''' Receive then gives back as an RTU frame.
    ''' </summary>
    Friend Overrides Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean
        Dim ip As String = Nothing, port As UShort
        Dim unit As Byte = Endpoint(conn, ip, port)
        Dim frame As New ModbusTcpFrame(New Threading.AutoResetEvent(False), New Threading.AutoResetEvent(False))
        SyncLock mReplies
            ' The transaction id is taken, and any stale reply for this connection dropped, under
            ' one lock, so Receive cannot hand back an earlier request's reply.
            mTransactionId = CUShort((mTransactionId + 1) Mod 65536)
            frame.transactionId = mTransactionId
            mReplies.Remove(conn.CommunicationReference)
        End SyncLock
        ' The first byte of the RTU frame becomes the MBAP unit id.
        frame.unitId = data(0)
        ' Drops the unit byte and the two CRC bytes. An 8-byte read request leaves a 5-byte PDU,
        ' and followLength becomes 6, counting the unit id.
        frame.pdu = data.Skip(1).Take(data.Length - 3).ToArray()
        frame.followLength = CUShort(frame.pdu.Length + 1)
        ' Blocks until the reply arrives or the send or receive timeout runs out; a Nothing result
        ' is reported as a time-out.
        Dim reply As ModbusTcpFrame = mManager.SendCommand(ip, port, frame, mManager.sendTimeout * 1000, mManager.recvTimeout * 1000)
        If reply Is Nothing Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
            Return False
        End If
        SyncLock mReplies
            ' Wraps the reply PDU back into an RTU frame with a fresh CRC, so
            ' DeviceConnection.Unframe checks it exactly as it checks a serial reply.
            mReplies(conn.CommunicationReference) = conn.Frame(reply.pdu)
        End SyncLock
        Return True
    End Function

    Friend Overrides Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean
        SyncLock mReplies
            ' The stored reply is handed over once and removed; a second Receive without a new
            ' Send fails with the time-out error.
            If mReplies.TryGetValue(conn.CommunicationReference, data) Then
                mReplies.Remove(conn.CommunicationReference)
                Return True
            End If
        End SyncLock
        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
        Return False
    End Function

#Region "Scan"
    ''' <summary>
    ''' The addresses from first to last, counting up; none when last comes before first or the
    ''' two are of different families.
    ''' </summary>
    Friend Shared Function ScanAddresses(ByVal first As String, ByVal last As String) As IList(Of String)
        Dim result As New List(Of String)
        ' The parse throws on text that is not an address.
        Dim current As Byte() = Net.IPAddress.Parse(first).GetAddressBytes()
        Dim final As Byte() = Net.IPAddress.Parse(last).GetAddressBytes()
        ' An IPv4 and an IPv6 address have different byte counts, so such a range is empty.
        If current.Length <> final.Length Then Return result
        Do
            ' Compares the bytes from the most significant one; the first differing byte decides
            ' the order.
            Dim order As Integer = 0
            For index As Integer = 0 To current.Length - 1
                order = current(index).CompareTo(final(index))
                If order <> 0 Then Exit For
            Next
            If order > 0 Then Exit Do
            ' The copy matters because current is incremented in place below.
            result.Add(New Net.IPAddress(CType(current.Clone(), Byte())).ToString())
            ' An address equal to the last one has just been added, so the range ends here.
            If order = 0 Then Exit Do
            For index As Integer = current.Length - 1 To 0 Step -1
                current(index) = CByte((current(index) + 1) And &HFF)
                If current(index) <> 0 Then Exit For
            Next
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Scan task: each address of the range is probed on the Modbus TCP port, each unit id behind
    ''' it is read for the table's ID registers, and every unit matching a table entry is reported
    ''' in one OnScanResponse, also after a stop.
    ''' </summary>
    Private Sub ScanDevice(ByVal invokeId As String, ByVal args As Object)
        Dim events As IDtmEvents = mCommMainImpl.FdtContainer
        Dim items As String = String.Empty
        events.OnProgress(mCommMainImpl.SystemTag, "Scanning device on TCP", 0, True)
        Try
            Dim addresses As IList(Of String) = ScanAddresses(CStr(mCommMainImpl.Parameter.GetValue(DtmParameter.DtmScanStartIPName)), CStr(mCommMainImpl.Parameter.GetValue(DtmParameter.DtmScanEndIPName)))
            For index As Integer = 0 To addresses.Count - 1
                ' The stop flag is checked between addresses, so an address already being probed
                ' finishes first.
                If mScanStop Then Exit For
                items &= CheckDeviceModel(addresses(index))
                ' Integer percent of addresses done: with 3 addresses the steps are 33, 66 and
                ' 100.
                events.OnProgress(mCommMainImpl.SystemTag, "Scanning device on TCP", CShort((index + 1) * 100 \ addresses.Count), True)
            Next
        Catch ex As Exception
            ' A failure ends the loop, but the items found so far are still reported below.
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        events.OnProgress(mCommMainImpl.SystemTag, "Scanning device on TCP", 100, False)
        ' Always sent once per scan, after a stop or a failure too, with the items concatenated
        ' into the scan response frame.
        events.OnScanResponse(invokeId, ChannelUsbImpl.cScanResponseFrame.Replace("@detectDeviceItems@", items))
        mScanning = String.Empty
    End Sub

    ''' <summary>
    ''' The scan items of the units answering at one address.
    ''' </summary>
    Private Function CheckDeviceModel(ByVal ip As String) As String
        Dim items As String = String.Empty
        ' Scanning always probes the standard Modbus TCP port, whatever port a configured device
        ' uses.
        Dim port As UShort = ModbusConst.TCPPORT_MODBUS_TCP
        ' The direct unit id holds the connection while the units behind it are probed.
        If Not (mManager.EstablishConnection(ip, port) AndAlso mManager.Connect(ip, port, mManager.connectTimeout * 1000) AndAlso mManager.AddUnitID(ip, port, ModbusConst.UNITID_DIRECT)) Then
            ' Drops whatever the failed steps set up for this address.
            mManager.ReleaseConnection(ip, port)
            Return items
        End If
        Try
            For Each device As TcpIdTranslationTable_TcpDevice In mTranslationTable.Items
                For unit As Integer = ModbusConst.UNITID_OVERGW_MIN To ModbusConst.UNITID_OVERGW_MAX
                    ' Leaves only the unit loop; each further device entry then exits its own unit
                    ' loop at once.
                    If mScanStop Then Exit For
                    ' The probe sends through this channel's own Connect, Send, Receive and
                    ' Disconnect, addressed as "ip/port/unit".
                    Dim probe As New DeviceConnection(Me, Nothing)
                    probe.DeviceSystemTag = cScanSystemTag
                    probe.SlaveAddress = ip & "/" & port & "/" & unit
                    Dim requests As New List(Of PduData)
                    For Each register As TcpIdTranslationTable_ModbusRegister In device.IdRegisters.Items
                        Dim request As New PduData
                        request += FUNCCODE_READ_HOLDING_REGISTERS
                        ' Table addresses are hex and counted from one; the request carries them
                        ' from zero, so "0010" (16) is sent as 15.
                        request += CUShort(UInt16.Parse(register.Address, NumberStyles.HexNumber) - 1)
                        request += UInt16.Parse(register.Count)
                        request.objectCount = UInt16.Parse(register.Count)
                        requests.Add(request)
                    Next
                    ' Each probe connects, which adds its unit id, and disconnects afterwards,
                    ' while the direct unit id keeps the drive's connection open.
                    Dim responses As String() = probe.TransactionForScan(Guid.NewGuid.ToString, requests.ToArray)
                    ' Nothing means the probe could not connect, so that unit is skipped.
                    Dim matched As TcpIdTranslationTable_ScanDevice = If(responses Is Nothing, Nothing, MatchDevice(device, responses))
                    If matched IsNot Nothing Then
                        Dim variants As String = String.Empty
                        For Each register As TcpIdTranslationTable_ModbusRegister In matched.Items
                            variants &= String.Format(ChannelUsbImpl.cScanResponseVarItem, register.Idref, register.Value)
                        Next
                        ' The unit id fills both busAddress and slaveAddress of the item.
                        items &= String.Format(cScanResponseItem, matched.ManufactureId, matched.DeviceTypeId, matched.SubDeviceType, unit, ip, port, variants)
                    End If
                Next
            Next
        Finally
            ' Runs after a stop or an exception too, releasing the connection once no unit id
            ' remains on it.
            mManager.RemoveUnitID(ip, port, ModbusConst.UNITID_DIRECT)
        End Try
        Return items
    End Function

    ''' <summary>
    ''' The first scan device whose patterns the read registers match, with the values read; "*"
    ''' matches any character.
    ''' </summary>
    Private Shared Function MatchDevice(ByVal device As TcpIdTranslationTable_TcpDevice, ByVal responses As String()) As TcpIdTranslationTable_ScanDevice
        Dim values As New Dictionary(Of String, String)
        For index As Integer = 0 To responses.Length - 1
            ' Replies arrive in the order of the ID registers; a reply without registerValues,
            ' such as an error frame, is stored as "----".
            Dim read As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(responses(index), "registerValues=""(\w*)""")
            values(device.IdRegisters.Items(index).Id) = If(read.Success, read.Groups(1).Value, "----")
        Next
        For Each candidate As TcpIdTranslationTable_ScanDevice In device.ScanDevices
            ' Works on a copy, so the read values never overwrite the table's patterns.
            Dim result As TcpIdTranslationTable_ScanDevice = candidate.Clone()
            Dim matches As Boolean = True
            For index As Integer = 0 To candidate.Items.Length - 1
                Dim pattern As String = candidate.Items(index).Value
                Dim value As String = values(candidate.Items(index).Idref)
                ' A prefix match: the pattern "AB*" matches "ABC1" and "ABX", but not "AC1" or the
                ' shorter "AB".
                matches = matches AndAlso value.Length >= pattern.Length AndAlso
                    Enumerable.Range(0, pattern.Length).All(Function(i) pattern(i) = "*"c OrElse pattern(i) = value(i))
                ' The read value replaces the pattern in the copy, which becomes the item's
                ' variant list when every register matches.
                result.Items(index).Value = value
            Next
            ' Candidates are tried in table order, and the first match wins.
            If matches Then Return result
        Next
        Return Nothing
    End Function
#End Region

End Class
