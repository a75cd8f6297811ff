Imports System.IO.Ports
Imports Jigfdt.Fdt100

''' <summary>
''' The serial line channel: Modbus RTU on the port the DTM's PortName names, with its serial
''' parameters. A child's address is its SlaveAddress; DeviceConnection frames the requests as
''' on USB, without a header. The port opens with the first connection and closes with the last.
''' </summary>
<ComClass()> _
Public Class ChannelSerialImpl
    Implements IFdtChannel
    Implements IFdtChannelSubTopology
    Implements IFdtCommunication
    Implements IFdtFunctionBlockData
    Implements IChannel

    Private mChannelTag As String = Nothing
    Private mCommMainImpl As CommMainImpl
    Private mIsOpened As Boolean = False
    Private mLinkedDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    Private mOnlineDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    Private mPort As SerialPort
    Private mCommResourceLock As New Threading.AutoResetEvent(True)

    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
    End Sub

    ''' <summary>
    ''' The port's name, as PortName gives it unless a name was set.
    ''' </summary>
    Friend Property ChannelName As String
        Get
            Return If(mChannelTag, CStr(mCommMainImpl.Parameter.GetValue(DtmParameter.DtmPortName)))
        End Get
        Set(ByVal value As String)
            mChannelTag = value
        End Set
    End Property

#Region "Delegate communication function"
    Public Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements IFdtChannel.GetChannelParameters
        Return Nothing
    End Function

    Public Function GetChannelPath() As String Implements IFdtChannel.GetChannelPath
        Return mCommMainImpl.SystemTag & "/" & ChannelName
    End Function

    Public Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean Implements IFdtChannel.SetChannelParameters
        Return False
    End Function

    ''' <summary>
    ''' The slave address under path in a document.
    ''' </summary>
    Private Function SlaveAddressOf(ByVal fieldbusFrame As String, ByVal path As String, ByVal schema As String) As String
        Dim arrSchemas(2, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "fdtparam" : arrSchemas(1, 1) = "DTMParameterSchema.xml"
        arrSchemas(2, 0) = "" : arrSchemas(2, 1) = schema
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        If doc.LoadXmlDoc(fieldbusFrame) = False Then Throw New ArgumentException("fieldbusFrame")
        Return Byte.Parse(doc.GetAttributeValue(path)).ToString()
    End Function

    Public Sub OnAddChild(ByVal childsystemTag As String) Implements IFdtChannelSubTopology.OnAddChild
        If mLinkedDtmList.ContainsKey(childsystemTag) Then Exit Sub
        Dim conn As New DeviceConnection(Me, Nothing)
        conn.DeviceSystemTag = childsystemTag
        Dim t As IFdtTopology = mCommMainImpl.FdtContainer
        Dim dtm As IDtmParameter = t.GetDtmForSystemTag(childsystemTag)
        Dim FdtFrame As String = dtm.GetParameters("FDT")
        t.ReleaseDtmForSystemTag(childsystemTag)
        conn.SlaveAddress = SlaveAddressOf(FdtFrame, "//BusInformation/SlaveAddress/@slaveAddress", "DTMParameterSchema.xml")
        mLinkedDtmList.Add(childsystemTag, conn)
    End Sub

    Public Sub OnRemoveChild(ByVal childsystemTag As String) Implements IFdtChannelSubTopology.OnRemoveChild
        mLinkedDtmList.Remove(childsystemTag)
    End Sub

    ''' <summary>
    ''' The serial line has no scan.
    ''' </summary>
    Public Function ScanRequest(ByVal invokeId As String) As Boolean Implements IFdtChannelSubTopology.ScanRequest
        Return False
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
    ''' Queues the connect to the frame's slave address; a second connection to the same address
    ''' is refused.
    ''' </summary>
    Public Function ConnectRequest(ByVal callBack As IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean Implements IFdtCommunication.ConnectRequest
        If callBack Is Nothing Then Throw New ArgumentNullException("callBack")
        If protocolId.ToLowerInvariant <> CommMainImpl.ModbusSLUuid OrElse Not mIsOpened Then Return False
        Dim systemTag As String = Text.RegularExpressions.Regex.Match(fieldbusFrame, "<ConnectRequest\s[^>]*systemTag\s*=\s*""([^""]*)""").Groups(1).Value
        Dim address As String = SlaveAddressOf(fieldbusFrame, "//ConnectRequest/fdtparam:SlaveAddress/@slaveAddress", "HITModbusCommunicationSchema.xml")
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
        Return ChannelUsbImpl.cSupportedProtocolResponse.Replace("@protocolId@", CommMainImpl.ModbusSLUuid).Replace("@protocolName@", CommMainImpl.ModbusSLName)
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

    Friend Function Open() As Boolean Implements IChannel.Open
        mIsOpened = True
        Return True
    End Function

    Friend Function Close() As Boolean Implements IChannel.Close
        mIsOpened = False
        mOnlineDtmList.Clear()
        ClosePort()
        Return True
    End Function

    Private Sub ClosePort()
        If mPort IsNot Nothing Then mPort.Close()
        mPort = Nothing
    End Sub

    Private Function Setting(ByVal name As String) As Integer
        Return CInt(mCommMainImpl.Parameter.GetValue(name))
    End Function

    ''' <summary>
    ''' Opens the port, if it is not open yet, with the DTM's serial parameters.
    ''' </summary>
    Friend Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean Implements IChannel.Connect
        Try
            If mPort Is Nothing Then
                Dim port As New SerialPort(CStr(mCommMainImpl.Parameter.GetValue(DtmParameter.DtmPortName)), Setting(DtmParameter.DtmBaudrate), CType(Setting(DtmParameter.DtmParity), Parity), Setting(DtmParameter.DtmDataLength), CType(Setting(DtmParameter.DtmStopBit), StopBits))
                port.Open()
                mPort = port
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Return False
        End Try
        mOnlineDtmList(conn.CommunicationReference) = conn
        response = ChannelUsbImpl.cConnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
        Return True
    End Function

    Friend Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean Implements IChannel.Disconnect
        mOnlineDtmList.Remove(conn.CommunicationReference)
        If mOnlineDtmList.Count = 0 Then ClosePort()
        response = ChannelUsbImpl.cDisconnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
        Return True
    End Function

    ''' <summary>
    ''' Sends a frame after the silent interval that separates RTU frames, dropping any bytes
    ''' still waiting to be read.
    ''' </summary>
    Friend Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Send
        If mPort Is Nothing Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Return False
        End If
        mCommResourceLock.WaitOne()
        Try
            Threading.Thread.Sleep(Setting(DtmParameter.DtmSilentInterval))
            mPort.DiscardInBuffer()
            mPort.Write(data, 0, data.Length)
            Return True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
            Return False
        Finally
            mCommResourceLock.Set()
        End Try
    End Function

    ''' <summary>
    ''' Reads one reply: the bytes that arrive within the response timeout, up to a silent
    ''' interval. A reply from another address counts as no reply.
    ''' </summary>
    Friend Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Receive
        Dim received As New List(Of Byte)
        If mPort IsNot Nothing Then
            Dim silence As TimeSpan = TimeSpan.FromMilliseconds(Setting(DtmParameter.DtmSilentInterval))
            Dim deadline As DateTime = DateTime.Now.AddMilliseconds(Setting(DtmParameter.DtmResponseTimeout))
            Dim lastByte As DateTime = DateTime.MaxValue
            While DateTime.Now < deadline AndAlso DateTime.Now - lastByte < silence
                If mPort.BytesToRead > 0 Then
                    Dim chunk(mPort.BytesToRead - 1) As Byte
                    received.AddRange(chunk.Take(mPort.Read(chunk, 0, chunk.Length)))
                    lastByte = DateTime.Now
                Else
                    Threading.Thread.Sleep(1)
                End If
            End While
        End If
        If received.Count < 4 OrElse received(0).ToString() <> conn.SlaveAddress Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
            Return False
        End If
        data = received.ToArray()
        Return True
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
    ''' Only the data request has a meaning on a serial line: its bytes are sent as they are.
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
        mLinkedDtmList(systemTag).SlaveAddress = dtmParam.SlaveAddress.ToString()
    End Sub

    Friend Sub WriteChildAddress(ByVal systemTag As String, ByVal fieldbusFrame As String) Implements IChannel.WriteChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then Exit Sub
        Dim topology As IFdtTopology = CType(mCommMainImpl.FdtContainer, IFdtTopology)
        Dim dtm As IDtm = topology.GetDtmForSystemTag(systemTag)
        CType(dtm, IDtmParameter).SetParameters("FDT/DtmDevice/BusInformation", fieldbusFrame)
        topology.ReleaseDtmForSystemTag(systemTag)
    End Sub
#End Region

End Class
