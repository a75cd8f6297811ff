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
    Implements IFdtChannel
    Implements IFdtChannelSubTopology
    Implements IFdtCommunication
    Implements IFdtFunctionBlockData
    Implements IChannel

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
    Private Const cScanSystemTag As String = "00000000-0000-0000-0000-000000000000"

    Private mChannelTag As String = CommMainImpl.ChannelTCPName
    Private mCommMainImpl As CommMainImpl
    Private mIsOpened As Boolean = False
    Private mLinkedDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    Private mOnlineDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    Private mTranslationTable As TcpIdTranslationTable
    Private mManager As ModbusTcpConManager
    ''' <summary>
    ''' The reply each connection's last request got, keyed by communication reference.
    ''' </summary>
    Private mReplies As New Dictionary(Of String, Byte())
    Private mTransactionId As UShort = 0
    Private mScaning As String = String.Empty
    Private mScanStop As Boolean = False

    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
        mTranslationTable = New TcpIdTranslationTable
        mTranslationTable.Deserialize(DocTemplate.ReadXmlTextFile("TcpIdTranslationTable.xml"))
    End Sub

#Region "Delegate communication function"
    Public Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements IFdtChannel.GetChannelParameters
        Return Nothing
    End Function

    Public Function GetChannelPath() As String Implements IFdtChannel.GetChannelPath
        Return mCommMainImpl.SystemTag & "/" & mChannelTag
    End Function

    Public Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean Implements IFdtChannel.SetChannelParameters
        Return False
    End Function

    ''' <summary>
    ''' The "tcpAddress/tcpPort/slaveAddress" of the ModbusTCP element under path in a document.
    ''' </summary>
    Private Function TcpAddress(ByVal fieldbusFrame As String, ByVal path As String, ByVal schema As String) As String
        Dim arrSchemas(2, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "mb" : arrSchemas(1, 1) = "HITModbusAddressSchema.xml"
        arrSchemas(2, 0) = "" : arrSchemas(2, 1) = schema
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        If doc.LoadXmlDoc(fieldbusFrame) = False Then Throw New ArgumentException("fieldbusFrame")
        Return doc.GetAttributeValue(path & "/mb:ModbusTCP/@tcpAddress") & "/" & doc.GetAttributeValue(path & "/mb:ModbusTCP/@tcpPort") & "/" & doc.GetAttributeValue(path & "/mb:ModbusTCP/@slaveAddress")
    End Function

    Public Sub OnAddChild(ByVal childsystemTag As String) Implements IFdtChannelSubTopology.OnAddChild
        If mLinkedDtmList.ContainsKey(childsystemTag) Then Exit Sub
        Dim conn As New DeviceConnection(Me, Nothing)
        conn.DeviceSystemTag = childsystemTag
        Dim t As IFdtTopology = mCommMainImpl.FdtContainer
        Dim dtm As IDtmParameter = t.GetDtmForSystemTag(childsystemTag)
        Dim FdtFrame As String = dtm.GetParameters("FDT")
        t.ReleaseDtmForSystemTag(childsystemTag)
        conn.SlaveAddress = TcpAddress(FdtFrame, "//BusInformation/UserDefinedBus", "DTMParameterSchema.xml")
        mLinkedDtmList.Add(childsystemTag, conn)
    End Sub

    Public Sub OnRemoveChild(ByVal childsystemTag As String) Implements IFdtChannelSubTopology.OnRemoveChild
        mLinkedDtmList.Remove(childsystemTag)
    End Sub

    ''' <summary>
    ''' Scans ScanStartIP to ScanEndIP; the same invoke id again stops the running scan.
    ''' </summary>
    Public Function ScanRequest(ByVal invokeId As String) As Boolean Implements IFdtChannelSubTopology.ScanRequest
        If mScaning = invokeId Then
            mScanStop = True
            Return True
        End If
        If Not mIsOpened Then
            CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ScanNotAvailable)
            Return False
        End If
        mScaning = invokeId
        mScanStop = False
        Dim task As New SingleTask("Category:Scan")
        task.Argument = Me
        task.StrategyDelegate = AddressOf ScanDevice
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function

    Public Function ValidateAddChild(ByVal childsystemTag As String) As Boolean Implements IFdtChannelSubTopology.ValidateAddChild
        ' At most 32 children can be linked to this channel, as on USB.
        If mLinkedDtmList.Count >= 32 Then
            CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.AddingDtmIsLimitted)
            Return False
        End If
        Return True
    End Function

    Public Function ValidateRemoveChild(ByVal childsystemTag As String) As Boolean Implements IFdtChannelSubTopology.ValidateRemoveChild
        If Not mLinkedDtmList.ContainsKey(childsystemTag) Then Return False
        Return Not mOnlineDtmList.ContainsKey(mLinkedDtmList(childsystemTag).CommunicationReference)
    End Function

    Public Sub Abort(ByVal fieldbusFrame As String) Implements IFdtCommunication.Abort
        Dim reference As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<Abort\s[^>]*communicationReference\s*=\s*""([^""]*)""")
        If reference.Success AndAlso mOnlineDtmList.ContainsKey(reference.Groups(1).Value) Then
            mOnlineDtmList(reference.Groups(1).Value).Abort()
        End If
    End Sub

    ''' <summary>
    ''' Queues the connect to the ModbusTCP address of the frame. A second connection to the same
    ''' address and unit is refused.
    ''' </summary>
    Public Function ConnectRequest(ByVal callBack As IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.ConnectRequest
        If callBack Is Nothing Then Throw New ArgumentNullException("callBack")
        If protocolId.ToLowerInvariant <> CommMainImpl.ModbusTCPUuid OrElse Not mIsOpened Then Return False
        Dim systemTag As String = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<ConnectRequest\s[^>]*systemTag\s*=\s*""([^""]*)""").Groups(1).Value
        Dim address As String = TcpAddress(fieldbusFrame, "//ConnectRequest", "HITModbusCommunicationSchema.xml")
        For Each c As DeviceConnection In mOnlineDtmList.Values
            If c.SlaveAddress = address Then
                CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ConflictSlaveAddress)
                Return False
            End If
        Next
        Dim conn As DeviceConnection = Nothing
        If Not mLinkedDtmList.TryGetValue(systemTag, conn) Then
            conn = New DeviceConnection(Me, Nothing)
            conn.DeviceSystemTag = systemTag
        End If
        conn.FdtCommunicationEvents = callBack
        conn.SlaveAddress = address
        Dim task As New SingleTask("Category:Connect")
        task.StrategyDelegate = AddressOf conn.Connect
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function

    Public Function DisconnectRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.DisconnectRequest
        Dim reference As String = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<DisconnectRequest\s[^>]*communicationReference\s*=\s*""([^""]*)""").Groups(1).Value
        If Not mOnlineDtmList.ContainsKey(reference) Then Return False
        Dim task As New SingleTask("Category:Disconnect")
        task.StrategyDelegate = AddressOf mOnlineDtmList(reference).Disconnect
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function

    Public Function GetSupportedProtocols() As String Implements IFdtCommunication.GetSupportedProtocols
        Return ChannelUsbImpl.cSupportedProtocolResponse.Replace("@protocolId@", CommMainImpl.ModbusTCPUuid).Replace("@protocolName@", CommMainImpl.ModbusTCPName)
    End Function

    Public Function SequenceBegin(ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.SequenceBegin
        Return False
    End Function

    Public Function SequenceEnd(ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.SequenceEnd
        Return False
    End Function

    Public Function SequenceStart(ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.SequenceStart
        Return False
    End Function

    Public Function TransactionRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.TransactionRequest
        Return ChannelUsbImpl.StartTransaction(mCommMainImpl, mOnlineDtmList, invokeId, fieldbusFrame)
    End Function

    Public Function GetFBInstanceData(ByVal systemTag As String) As String Implements IFdtFunctionBlockData.GetFBInstanceData
        Return "<?xml version=""1.0"" encoding=""utf-16"" ?><FDT xmlns=""x-schema:FDTFailSafeDataSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""/>"
    End Function

    Public Function SelectFBInstance(ByVal systemTag As String) As Boolean Implements IFdtFunctionBlockData.SelectFBInstance
        Return False
    End Function
#End Region

#Region "Function as a Channel"
    Friend ReadOnly Property LinkedDtmList() As IDictionary(Of String, DeviceConnection) Implements IChannel.LinkedDtmList
        Get
            Return mLinkedDtmList
        End Get
    End Property

    Friend ReadOnly Property OnlineDtmList() As IDictionary(Of String, DeviceConnection) Implements IChannel.OnlineDtmList
        Get
            Return mOnlineDtmList
        End Get
    End Property

    Friend Sub Init() Implements IChannel.Init
    End Sub

    ''' <summary>
    ''' Sets the connection manager up from the DTM's TCP parameters (timeouts in seconds, the
    ''' keep-alive interval in minutes).
    ''' </summary>
    Friend Function Open() As Boolean Implements IChannel.Open
        Dim parameter As DtmParameter = mCommMainImpl.Parameter
        mManager = New ModbusTcpConManager()
        mManager.connectTimeout = CInt(parameter.GetValue(DtmParameter.DtmConnectTimeoutName))
        mManager.sendTimeout = CInt(parameter.GetValue(DtmParameter.DtmSendTimeoutName))
        mManager.recvTimeout = CInt(parameter.GetValue(DtmParameter.DtmRecvTimeoutName))
        mManager.keepAliveEnable = CInt(parameter.GetValue(DtmParameter.DtmKeepAliveEnableName)) = EnumKeepAlive.Enable
        mManager.keepAliveInterval = CInt(parameter.GetValue(DtmParameter.DtmKeepAliveIntervalName))
        mIsOpened = True
        Return True
    End Function

    Friend Function Close() As Boolean Implements IChannel.Close
        mScanStop = True
        mIsOpened = False
        If mManager IsNot Nothing Then mManager.ReleaseAllConnection()
        mOnlineDtmList.Clear()
        Return True
    End Function

    Private Shared Function Endpoint(ByVal conn As DeviceConnection, ByRef ip As String, ByRef port As UShort) As Byte
        Dim parts As String() = conn.SlaveAddress.Split("/"c)
        ip = parts(0)
        port = UShort.Parse(parts(1))
        Return Byte.Parse(parts(2))
    End Function

    Friend Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean Implements IChannel.Connect
        Dim ip As String = Nothing, port As UShort
        Dim unit As Byte = Endpoint(conn, ip, port)
        If mManager.EstablishConnection(ip, port) AndAlso mManager.Connect(ip, port, mManager.connectTimeout * 1000) AndAlso mManager.AddUnitID(ip, port, unit) Then
            mOnlineDtmList(conn.CommunicationReference) = conn
            response = ChannelUsbImpl.cConnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
            Return True
        End If
        response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
        Return False
    End Function

    ''' <summary>
    ''' The last unit id using a drive's connection releases it.
    ''' </summary>
    Friend Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean Implements IChannel.Disconnect
        Dim ip As String = Nothing, port As UShort
        Dim unit As Byte = Endpoint(conn, ip, port)
        mManager.RemoveUnitID(ip, port, unit)
        mOnlineDtmList.Remove(conn.CommunicationReference)
        response = ChannelUsbImpl.cDisconnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
        Return True
    End Function

    ''' <summary>
    ''' Sends an RTU frame, [unit id][PDU][CRC], as an MBAP frame and waits for the reply, which
    ''' Receive then gives back as an RTU frame.
    ''' </summary>
    Friend Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Send
        Dim ip As String = Nothing, port As UShort
        Dim unit As Byte = Endpoint(conn, ip, port)
        Dim frame As New ModbusTcpFrame(New Threading.AutoResetEvent(False), New Threading.AutoResetEvent(False))
        SyncLock mReplies
            mTransactionId = CUShort((mTransactionId + 1) Mod 65536)
            frame.transactionId = mTransactionId
            mReplies.Remove(conn.CommunicationReference)
        End SyncLock
        frame.unitId = data(0)
        frame.pdu = data.Skip(1).Take(data.Length - 3).ToArray()
        frame.followLength = CUShort(frame.pdu.Length + 1)
        Dim reply As ModbusTcpFrame = mManager.SendCommand(ip, port, frame, mManager.sendTimeout * 1000, mManager.recvTimeout * 1000)
        If reply Is Nothing Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
            Return False
        End If
        SyncLock mReplies
            mReplies(conn.CommunicationReference) = conn.Frame(reply.pdu)
        End SyncLock
        Return True
    End Function

    Friend Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Receive
        SyncLock mReplies
            If mReplies.TryGetValue(conn.CommunicationReference, data) Then
                mReplies.Remove(conn.CommunicationReference)
                Return True
            End If
        End SyncLock
        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
        Return False
    End Function

    Friend Function MakeCommResponse(ByVal conn As DeviceConnection, ByVal respPdu As Byte(), ByVal reqPdu As PduData) As String Implements IChannel.MakeCommResponse
        Return ChannelUsbImpl.MakeCommResponse(conn, respPdu, reqPdu)
    End Function

    Friend Function MakeCommErrResponse(ByVal conn As DeviceConnection, ByVal type As Integer, Optional ByVal data() As Byte = Nothing) As String Implements IChannel.MakeCommErrResponse
        Return ChannelUsbImpl.MakeCommErrResponse(conn, type, data)
    End Function

    Friend Function MakeCommResponsePrivate(ByVal conn As DeviceConnection, ByVal respData() As Byte) As String Implements IChannel.MakeCommResponsePrivate
        Return ChannelUsbImpl.MakeCommResponsePrivate(conn, respData)
    End Function

    ''' <summary>
    ''' Only the data request has a meaning on TCP: its bytes are sent as an RTU frame would be.
    ''' </summary>
    Friend Function SendPrivate(ByVal conn As DeviceConnection, ByVal type As Integer, ByVal data As Object, ByRef errorResp As String) As Boolean Implements IChannel.SendPrivate
        If type = ChannelUsbImpl.UsbRequestType.DataRequest Then Return Send(conn, CType(data, Byte()), errorResp)
        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
        Return False
    End Function

    Friend Function ReceivePrivate(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivate
        Return Receive(conn, data, errorResp)
    End Function

    Friend Function ReceivePrivateForBackground(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivateForBackground
        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
        Return False
    End Function

    Public Sub ReadChildAddress(ByVal systemTag As String) Implements IChannel.ReadChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then Exit Sub
        Dim topology As IFdtTopology = CType(mCommMainImpl.FdtContainer, IFdtTopology)
        Dim dtm As IDtm = topology.GetDtmForSystemTag(systemTag)
        Dim FdtFrame As String = CType(dtm, IDtmParameter).GetParameters("FDT")
        topology.ReleaseDtmForSystemTag(systemTag)
        Dim dtmParam As New DtmParameter
        dtmParam.Init(FdtFrame)
        mLinkedDtmList(systemTag).ConnectedDtmParameter = dtmParam
        If dtmParam.UserDefinedBusTCP Is Nothing Then Throw New ArgumentException("fieldbusFrame.UserDefinedBus")
        mLinkedDtmList(systemTag).SlaveAddress = dtmParam.UserDefinedBusTCP.tcpAddress & "/" & dtmParam.UserDefinedBusTCP.tcpPort.ToString & "/" & dtmParam.UserDefinedBusTCP.slaveAddress.ToString
    End Sub

    Friend Sub WriteChildAddress(ByVal systemTag As String, ByVal fieldbusFrame As String) Implements IChannel.WriteChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then Exit Sub
        Dim topology As IFdtTopology = CType(mCommMainImpl.FdtContainer, IFdtTopology)
        Dim dtm As IDtm = topology.GetDtmForSystemTag(systemTag)
        CType(dtm, IDtmParameter).SetParameters("FDT/DtmDevice/BusInformation", fieldbusFrame)
        topology.ReleaseDtmForSystemTag(systemTag)
    End Sub
#End Region

#Region "Scan"
    ''' <summary>
    ''' The addresses from first to last, counting up; none when last comes before first or the
    ''' two are of different families.
    ''' </summary>
    Friend Shared Function ScanAddresses(ByVal first As String, ByVal last As String) As IList(Of String)
        Dim result As New List(Of String)
        Dim current As Byte() = Net.IPAddress.Parse(first).GetAddressBytes()
        Dim final As Byte() = Net.IPAddress.Parse(last).GetAddressBytes()
        If current.Length <> final.Length Then Return result
        Do
            Dim order As Integer = 0
            For index As Integer = 0 To current.Length - 1
                order = current(index).CompareTo(final(index))
                If order <> 0 Then Exit For
            Next
            If order > 0 Then Exit Do
            result.Add(New Net.IPAddress(CType(current.Clone(), Byte())).ToString())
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
                If mScanStop Then Exit For
                items &= CheckDeviceModel(addresses(index))
                events.OnProgress(mCommMainImpl.SystemTag, "Scanning device on TCP", CShort((index + 1) * 100 \ addresses.Count), True)
            Next
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        events.OnProgress(mCommMainImpl.SystemTag, "Scanning device on TCP", 100, False)
        events.OnScanResponse(invokeId, ChannelUsbImpl.cScanResponseFrame.Replace("@detectDeviceItems@", items))
        mScaning = String.Empty
    End Sub

    ''' <summary>
    ''' The scan items of the units answering at one address.
    ''' </summary>
    Private Function CheckDeviceModel(ByVal ip As String) As String
        Dim items As String = String.Empty
        Dim port As UShort = ModbusConst.TCPPORT_MODBUS_TCP
        ' The direct unit id holds the connection while the units behind it are probed.
        If Not (mManager.EstablishConnection(ip, port) AndAlso mManager.Connect(ip, port, mManager.connectTimeout * 1000) AndAlso mManager.AddUnitID(ip, port, ModbusConst.UNITID_DIRECT)) Then
            mManager.ReleaseConnection(ip, port)
            Return items
        End If
        Try
            For Each device As TcpIdTranslationTable_TcpDevice In mTranslationTable.Items
                For unit As Integer = ModbusConst.UNITID_OVERGW_MIN To ModbusConst.UNITID_OVERGW_MAX
                    If mScanStop Then Exit For
                    Dim probe As New DeviceConnection(Me, Nothing)
                    probe.DeviceSystemTag = cScanSystemTag
                    probe.SlaveAddress = ip & "/" & port & "/" & unit
                    Dim requests As New List(Of PduData)
                    For Each register As TcpIdTranslationTable_ModbusRegister In device.IdRegisters.Items
                        Dim request As New PduData
                        request += CByte(&H3)
                        request += CUShort(UInt16.Parse(register.Address, NumberStyles.HexNumber) - 1)
                        request += UInt16.Parse(register.Count)
                        request.objectCount = UInt16.Parse(register.Count)
                        requests.Add(request)
                    Next
                    Dim responses As String() = probe.TransactionForScan(Guid.NewGuid.ToString, requests.ToArray)
                    Dim matched As TcpIdTranslationTable_ScanDevice = If(responses Is Nothing, Nothing, MatchDevice(device, responses))
                    If matched IsNot Nothing Then
                        Dim variants As String = String.Empty
                        For Each register As TcpIdTranslationTable_ModbusRegister In matched.Items
                            variants &= String.Format(ChannelUsbImpl.cScanResponseVarItem, register.Idref, register.Value)
                        Next
                        items &= String.Format(cScanResponseItem, matched.ManufactureId, matched.DeviceTypeId, matched.SubDeviceType, unit, ip, port, variants)
                    End If
                Next
            Next
        Finally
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
            Dim read As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(responses(index), "registerValues=""(\w*)""")
            values(device.IdRegisters.Items(index).Id) = If(read.Success, read.Groups(1).Value, "----")
        Next
        For Each candidate As TcpIdTranslationTable_ScanDevice In device.ScanDevices
            Dim result As TcpIdTranslationTable_ScanDevice = candidate.Clone()
            Dim matches As Boolean = True
            For index As Integer = 0 To candidate.Items.Length - 1
                Dim pattern As String = candidate.Items(index).Value
                Dim value As String = values(candidate.Items(index).Idref)
                matches = matches AndAlso value.Length >= pattern.Length AndAlso
                    Enumerable.Range(0, pattern.Length).All(Function(i) pattern(i) = "*"c OrElse pattern(i) = value(i))
                result.Items(index).Value = value
            Next
            If matches Then Return result
        Next
        Return Nothing
    End Function
#End Region

End Class
