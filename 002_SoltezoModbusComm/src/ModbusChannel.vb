Imports Jigfdt.Fdt100

''' <summary>
''' What the serial line and Modbus TCP channels share, in the shape of ChannelUsbImpl: the
''' linked and online children, the connect and disconnect requests queued for their
''' DeviceConnection, the transactions, and the responses ChannelUsbImpl builds for all channels.
''' Each channel says how its children's addresses are written and how it reaches the drives.
''' </summary>
Public MustInherit Class ModbusChannel
    Implements IFdtChannel
    Implements IFdtChannelSubTopology
    Implements IFdtCommunication
    Implements IFdtFunctionBlockData
    Implements IChannel

    ''' <summary>
    ''' The owning DTM, which supplies the frame (FdtContainer), its system tag, the schema folder
    ''' and the ThreadManager that runs the queued tasks.
    ''' </summary>
    Protected mCommMainImpl As CommMainImpl
    ''' <summary>
    ''' ConnectRequest refuses every request while this is False. Nothing in this class sets it.
    ''' </summary>
    Protected mIsOpened As Boolean = False
    ''' <summary>
    ''' Keyed by child system tag. It holds one DeviceConnection per linked child, with the address
    ''' read from that child's parameters.
    ''' </summary>
    Private mLinkedDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    ''' <summary>
    ''' Keyed by communication reference, as Abort, DisconnectRequest and ValidateRemoveChild look
    ''' it up. This class only reads it; it is handed to ChannelUsbImpl for transactions.
    ''' </summary>
    Private mOnlineDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)

    Protected Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
    End Sub

#Region "What each channel says"
    ''' <summary>
    ''' ConnectRequest compares this with the lowercased protocol id of the request, so it must be
    ''' lower case to match anything.
    ''' </summary>
    Protected MustOverride ReadOnly Property ProtocolId As String
    Protected MustOverride ReadOnly Property ProtocolName As String

    ''' <summary>
    ''' The address, as DeviceConnection.SlaveAddress keeps it, that a child's FDT parameters give.
    ''' </summary>
    Protected MustOverride Function ChildAddress(ByVal fdtParameters As String) As String

    ''' <summary>
    ''' The same address as a child's parameters, read with DtmParameter, give it.
    ''' </summary>
    Friend MustOverride Function ChildAddress(ByVal parameters As DtmParameter) As String

    ''' <summary>
    ''' The address a connect request asks for.
    ''' </summary>
    Protected MustOverride Function ConnectAddress(ByVal fieldbusFrame As String) As String

    Public MustOverride Function GetChannelPath() As String Implements IFdtChannel.GetChannelPath
    Friend MustOverride Function Open() As Boolean Implements IChannel.Open
    Friend MustOverride Function Close() As Boolean Implements IChannel.Close
    Friend MustOverride Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean Implements IChannel.Connect
    Friend MustOverride Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean Implements IChannel.Disconnect
    Friend MustOverride Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Send
    Friend MustOverride Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Receive
#End Region

    ''' <summary>
    ''' The attribute at path in a document, read as ChannelUsbImpl reads the frames.
    ''' </summary>
    Protected Function AttributeValue(ByVal document As String, ByVal schema As String, ByVal path As String) As String
        ' Four rows of prefix and schema file. The last row has an empty prefix, so the document's
        ' own schema is the default namespace for path.
        Dim arrSchemas(3, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "fdtparam" : arrSchemas(1, 1) = "DTMParameterSchema.xml"
        arrSchemas(2, 0) = "mb" : arrSchemas(2, 1) = "HITModbusAddressSchema.xml"
        arrSchemas(3, 0) = "" : arrSchemas(3, 1) = schema
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        ' A document that fails to load throws rather than giving Nothing, so OnAddChild and
        ' ConnectRequest fail with an exception.
        If doc.LoadXmlDoc(document) = False Then Throw New ArgumentException("fieldbusFrame")
        Return doc.GetAttributeValue(path)
    End Function

#Region "Delegate communication function"
    Public Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements IFdtChannel.GetChannelParameters
        ' Channel parameters are not offered: reading them gives Nothing and writing them gives
        ' False.
        Return Nothing
    End Function

    Public Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean Implements IFdtChannel.SetChannelParameters
        Return False
    End Function

    Public Sub OnAddChild(ByVal childsystemTag As String) Implements IFdtChannelSubTopology.OnAddChild
        ' A tag that is already linked keeps its first connection and address.
        If mLinkedDtmList.ContainsKey(childsystemTag) Then Exit Sub
        Dim conn As New DeviceConnection(Me, Nothing)
        conn.DeviceSystemTag = childsystemTag
        Dim t As IFdtTopology = mCommMainImpl.FdtContainer
        Dim dtm As IDtmParameter = t.GetDtmForSystemTag(childsystemTag)
        Dim FdtFrame As String = dtm.GetParameters("FDT")
        ' The child DTM is released before its parameters are parsed, so it is not held if
        ' ChildAddress throws.
        t.ReleaseDtmForSystemTag(childsystemTag)
        conn.SlaveAddress = ChildAddress(FdtFrame)
        mLinkedDtmList.Add(childsystemTag, conn)
    End Sub

    Public Sub OnRemoveChild(ByVal childsystemTag As String) Implements IFdtChannelSubTopology.OnRemoveChild
        ' Removing a tag that is not linked does nothing.
        mLinkedDtmList.Remove(childsystemTag)
    End Sub

    Public Overridable Function ScanRequest(ByVal invokeId As String) As Boolean Implements IFdtChannelSubTopology.ScanRequest
        Return False
    End Function

    Public Function ValidateAddChild(ByVal childsystemTag As String) As Boolean Implements IFdtChannelSubTopology.ValidateAddChild
        ' At most 32 children can be linked to a channel, as on USB.
        If mLinkedDtmList.Count >= 32 Then
            CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.AddingDtmIsLimited)
            Return False
        End If
        Return True
    End Function

    Public Function ValidateRemoveChild(ByVal childsystemTag As String) As Boolean Implements IFdtChannelSubTopology.ValidateRemoveChild
        If Not mLinkedDtmList.ContainsKey(childsystemTag) Then Return False
        ' A child may be removed only when it is linked and its connection is not online.
        Return Not mOnlineDtmList.ContainsKey(mLinkedDtmList(childsystemTag).CommunicationReference)
    End Function

    Public Sub Abort(ByVal fieldbusFrame As String) Implements IFdtCommunication.Abort
        ' The communicationReference attribute of the Abort element is taken with a regular
        ' expression. For example, <Abort communicationReference="7"> gives "7".
        Dim reference As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<Abort\s[^>]*communicationReference\s*=\s*""([^""]*)""")
        ' A reference that is not online is ignored.
        If reference.Success AndAlso mOnlineDtmList.ContainsKey(reference.Groups(1).Value) Then
            mOnlineDtmList(reference.Groups(1).Value).Abort()
        End If
    End Sub

    ''' <summary>
    ''' Queues the connect to the address the frame asks for; a second connection to an address
    ''' already online is refused.
    ''' </summary>
    Public Function ConnectRequest(ByVal callBack As IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.ConnectRequest
        If callBack Is Nothing Then Throw New ArgumentNullException("callBack")
        ' A closed channel, or another protocol, refuses the request with False and no error
        ' message.
        If protocolId.ToLowerInvariant <> Me.ProtocolId OrElse Not mIsOpened Then Return False
        ' When the frame has no systemTag, the match fails and the tag is the empty string.
        Dim systemTag As String = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<ConnectRequest\s[^>]*systemTag\s*=\s*""([^""]*)""").Groups(1).Value
        Dim address As String = ConnectAddress(fieldbusFrame)
        For Each c As DeviceConnection In mOnlineDtmList.Values
            ' The addresses are compared as strings, so ConnectAddress and ChildAddress must write
            ' the same address in the same form.
            If c.SlaveAddress = address Then
                CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ConflictSlaveAddress)
                Return False
            End If
        Next
        Dim conn As DeviceConnection = Nothing
        ' A linked child reuses its DeviceConnection. Any other caller gets a fresh connection,
        ' which is not added to the linked list.
        If Not mLinkedDtmList.TryGetValue(systemTag, conn) Then
            conn = New DeviceConnection(Me, Nothing)
            conn.DeviceSystemTag = systemTag
        End If
        conn.FdtCommunicationEvents = callBack
        conn.SlaveAddress = address
        ' The connect runs later as a task started under invokeId, so True means the request was
        ' queued, not that the drive is connected.
        Dim task As New SingleTask("Category:Connect")
        task.StrategyDelegate = AddressOf conn.Connect
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function

    Public Function DisconnectRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.DisconnectRequest
        Dim reference As String = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<DisconnectRequest\s[^>]*communicationReference\s*=\s*""([^""]*)""").Groups(1).Value
        If Not mOnlineDtmList.ContainsKey(reference) Then Return False
        Dim task As New SingleTask("Category:Disconnect")
        ' AddressOf binds to the connection found now, so the task disconnects that connection
        ' even if the list changes before it runs.
        task.StrategyDelegate = AddressOf mOnlineDtmList(reference).Disconnect
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function

    Public Function GetSupportedProtocols() As String Implements IFdtCommunication.GetSupportedProtocols
        ' The shared ChannelUsbImpl response is filled in with this channel's protocol id and
        ' name.
        Return ChannelUsbImpl.cSupportedProtocolResponse.Replace("@protocolId@", ProtocolId).Replace("@protocolName@", ProtocolName)
    End Function

    Public Function SequenceBegin(ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.SequenceBegin
        ' Sequences are not supported; all three sequence calls give False.
        Return False
    End Function

    Public Function SequenceEnd(ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.SequenceEnd
        Return False
    End Function

    Public Function SequenceStart(ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.SequenceStart
        Return False
    End Function

    Public Function TransactionRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.TransactionRequest
        ' The online list goes along with the request, so ChannelUsbImpl finds the connection by
        ' its communication reference.
        Return ChannelUsbImpl.StartTransaction(mCommMainImpl, mOnlineDtmList, invokeId, fieldbusFrame)
    End Function

    Public Function GetFBInstanceData(ByVal systemTag As String) As String Implements IFdtFunctionBlockData.GetFBInstanceData
        ' The same empty fail-safe document is returned for every systemTag.
        Return "<?xml version=""1.0"" encoding=""utf-16"" ?><FDT xmlns=""x-schema:FDTFailSafeDataSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""/>"
    End Function

    Public Function SelectFBInstance(ByVal systemTag As String) As Boolean Implements IFdtFunctionBlockData.SelectFBInstance
        Return False
    End Function
#End Region

#Region "Function as a Channel"
    Friend ReadOnly Property LinkedDtmList() As IDictionary(Of String, DeviceConnection) Implements IChannel.LinkedDtmList
        Get
            ' The live dictionary is returned, not a copy, so changes a caller makes are seen
            ' here.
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
    ''' Of the private requests only the data request has a meaning here: its bytes are sent as
    ''' Send sends a frame, and its reply is read back as Receive reads one.
    ''' </summary>
    Friend Function SendPrivate(ByVal conn As DeviceConnection, ByVal type As Integer, ByVal data As Object, ByRef errorResp As String) As Boolean Implements IChannel.SendPrivate
        ' Data must be a Byte() for a data request, otherwise CType throws. Every other request
        ' type gets an access-denied error response and False.
        If type = ChannelUsbImpl.UsbRequestType.DataRequest Then Return Send(conn, CType(data, Byte()), errorResp)
        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
        Return False
    End Function

    Friend Function ReceivePrivate(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivate
        ' Size is not passed on; the reply is whatever one Receive reads.
        Return Receive(conn, data, errorResp)
    End Function

    Friend Function ReceivePrivateForBackground(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivateForBackground
        ' Background reads are always refused with an access-denied error response.
        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
        Return False
    End Function

    Public Sub ReadChildAddress(ByVal systemTag As String) Implements IChannel.ReadChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then Exit Sub
        Dim topology As IFdtTopology = CType(mCommMainImpl.FdtContainer, IFdtTopology)
        Dim dtm As IDtm = topology.GetDtmForSystemTag(systemTag)
        ' The child's current FDT parameters are read, so an address changed since OnAddChild is
        ' picked up.
        Dim FdtFrame As String = CType(dtm, IDtmParameter).GetParameters("FDT")
        topology.ReleaseDtmForSystemTag(systemTag)
        Dim dtmParam As New DtmParameter
        dtmParam.Init(FdtFrame)
        ' The parsed parameters are kept on the connection, and the address is derived from the
        ' same object.
        mLinkedDtmList(systemTag).ConnectedDtmParameter = dtmParam
        mLinkedDtmList(systemTag).SlaveAddress = ChildAddress(dtmParam)
    End Sub

    Friend Sub WriteChildAddress(ByVal systemTag As String, ByVal fieldbusFrame As String) Implements IChannel.WriteChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then Exit Sub
        Dim topology As IFdtTopology = CType(mCommMainImpl.FdtContainer, IFdtTopology)
        Dim dtm As IDtm = topology.GetDtmForSystemTag(systemTag)
        ' The frame replaces the child's BusInformation, the part its address is read from. The
        ' linked connection's SlaveAddress is not changed here; ReadChildAddress reads it again.
        CType(dtm, IDtmParameter).SetParameters("FDT/DtmDevice/BusInformation", fieldbusFrame)
        topology.ReleaseDtmForSystemTag(systemTag)
    End Sub
#End Region

End Class
