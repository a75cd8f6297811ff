' Implements the USB channel of a Modbus communication component: containers call it through the
' FDT interfaces to add and remove child device DTMs, scan for devices, connect, disconnect and
' run transactions, each as an XML frame answered with one built from the templates below. Request
' frames are parsed here into Modbus PDUs or raw private bytes and queued as tasks on the parent's
' ThreadManager. The IChannel methods Connect, Disconnect, Send, Receive and their private
' variants then do the USB I/O through UnsafeNativeMethods for a given DeviceConnection, all
' serialized by mCommResourceLock, which exists only between Open and Close. Open handles are
' shared per vid/pid/did in mUsbHandleList, while mLinkedDtmList holds children by system tag and
' mOnlineDtmList connected ones by communication reference. A background trace thread streams
' device trace data into an InvTraceBuffManager for the trace methods to read.
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Management
Imports System.Windows.Forms
Imports System.Threading
Imports Jigfdt.Fdt100
Imports Hitachi.DeviceSchema

''' <summary>
''' ComClass makes the public members and the implemented interfaces visible to COM clients.
''' </summary>
<ComClass()> _
Public Class ChannelUsbImpl
    Implements IFdtChannel
    Implements IFdtChannelSubTopology
    Implements IFdtCommunication
    Implements IFdtFunctionBlockData
    Implements IChannel
    Implements IHITInvTraceChannel

#Region "Constants"
    Friend Const cConnectResponse As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<FDT xmlns=""x-schema:HITModbusCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" _
& "<ConnectResponse communicationReference=""@communicationReference@""/>" _
& "</FDT>"
    Friend Const cDisconnectResponse As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<FDT xmlns=""x-schema:HITModbusCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" _
& "<DisconnectResponse communicationReference=""@communicationReference@""/>" _
& "</FDT>"
    Private Const cTransactResponse As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<FDT xmlns=""x-schema:HITModbusCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" _
& "<@command@ communicationReference=""@communicationReference@"" @attribute1@/>" _
& "</FDT>"
    Private Const cReadDeviceIdResponse As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<FDT xmlns=""x-schema:HITModbusCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" _
& "<ReadDeviceIdentificationRsp communicationReference=""@communicationReference@"" readDeviceIdCode=""@readDeviceIdCode@"" conformityLevel=""@conformityLevel@"" moreFollows=""@moreFollows@"" nextObjectId=""@nextObjectId@"" numberOfObjects=""@numberOfObjects@""/>@objectList@" _
& "</FDT>"
    Private Const cCommErrResponse As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<FDT xmlns=""x-schema:HITModbusCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" _
& "<fdt:CommunicationError tag=""@systemTag@"" communicationError=""@errorSymbol@"" @errorCodeAttribute@/>" _
& "</FDT>"
    ''' <summary>
    ''' Filled by GetSupportedProtocols with this channel's protocol id and protocol name.
    ''' </summary>
    Friend Const cSupportedProtocolResponse As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<FDT xmlns=""x-schema:DTMProtocolsSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" _
& "<fdt:BusCategories>" _
& "<fdt:BusCategory busCategory=""@protocolId@"" busCategoryName=""@protocolName@"">" _
& "<fdt:CommunicationTypeEntry communicationType=""supported""/>" _
& "</fdt:BusCategory>" _
& "</fdt:BusCategories>" _
& "</FDT>"
    Friend Const cScanResponseFrame As String = "<?xml version=""1.0"" encoding=""utf-16""?>" _
& "<TopologyScan xmlns=""x-schema:HITTopologyScanSchema.xml"" xmlns:hitdevice=""x-schema:HITDeviceSchema.xml"" xmlns:addr=""HITModbusAddressSchema"" xmlns:inf=""x-schema:DTMParameterSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" >@detectDeviceItems@</TopologyScan>"
    ''' <summary>
    ''' String.Format template for one found device: {0} to {2} come from the matched scan device
    ''' entry, {3}, {4} and {6} all take the Modbus address the probe answered on, {5} is the USB id
    ''' as vid/pid/did, {7} the USB header hex from the translation table and {8} the concatenated
    ''' variant items.
    ''' </summary>
    Private Const cScanResponseItem As String = "<hitdevice:HitDevice " _
& "fdt:manufacturerId=""{0}"" fdt:deviceTypeId=""{1}"" fdt:subDeviceType=""{2}"" busAddress=""{3}"">" _
& "<inf:BusInformation>" _
& "<inf:SlaveAddress slaveAddress=""{4}""/>" _
& "<inf:UserDefinedBus>" _
& "<addr:ModbusUSB slaveId=""{5}"" slaveAddress=""{6}"" usbHeader=""{7}""/>" _
& "</inf:UserDefinedBus>" _
& "</inf:BusInformation>" _
& "<fdt:DeviceTypeVariants>{8}</fdt:DeviceTypeVariants>" _
& "</hitdevice:HitDevice>"
    ''' <summary>
    ''' One entry per scan device item: orderCode takes the item's Idref and deviceTypeVariant the
    ''' register value read during the probe.
    ''' </summary>
    Friend Const cScanResponseVarItem As String = "<fdt:DeviceTypeVariant orderCode=""{0}"" deviceTypeVariant=""{1}""/>"
    Private Const HitachiUsbDriverName As String = "Hitachi AC_Servo/Inverter USB Driver"
    Private Const cGuardTimeVendorRequest As Integer = 5
#End Region
#Region "Enumerations"
    ''' <summary>
    ''' Selects what SendPrivate does; it handles VendorRequest, DataRequest, BackgroundStartRequest
    ''' and BackgroundStopRequest, and any other value, ClassRequest included, ends in its
    ''' ArgumentException branch and an access-denied error frame.
    ''' </summary>
    Public Enum UsbRequestType
        ClassRequest
        VendorRequest
        DataRequest
        BackgroundStartRequest
        BackgroundStopRequest
    End Enum

#End Region
#Region "Variables"
    ''' <summary>
    ''' Channel tag used as the second part of GetChannelPath; ChannelName can replace it.
    ''' </summary>
    Private mChannelTag As String = CommMainImpl.ChannelUSBName
    Private mChannelParameterNameList As String()
    Private mChannelParameterValueList As IDictionary(Of String, Fdt_Variant)
    Private mCommMainImpl As CommMainImpl
    Private mIsOpened As Boolean = False
    ''' <summary>
    ''' Children added through OnAddChild, keyed by system tag; ValidateAddChild refuses new
    ''' children once 32 are held. A tag found here marks a direct child, which Connect and
    ''' Disconnect treat as the owner of its device's USB handle.
    ''' </summary>
    Private mLinkedDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    ''' <summary>
    ''' Connections that opened successfully, keyed by CommunicationReference; Connect adds,
    ''' Disconnect removes and Close empties it. Transaction, abort and disconnect requests are
    ''' accepted only for references found here.
    ''' </summary>
    Private mOnlineDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    ''' <summary>
    ''' One open USB handle per physical device, keyed by vid/pid/did, the first three parts of a
    ''' SlaveAddress. Every connection whose address starts with that key uses the same handle, so
    ''' Send, Receive and the trace thread all look it up by that prefix.
    ''' </summary>
    Private mUsbHandleList As IDictionary(Of String, IntPtr) = New Dictionary(Of String, IntPtr)
    ''' <summary>
    ''' AutoResetEvent used as a mutual-exclusion lock around all USB I/O: WaitOne with a 3-second
    ''' timeout takes it and Set in each Finally gives it back. It exists only between Open and
    ''' Close.
    ''' </summary>
    Private mCommResourceLock As System.Threading.AutoResetEvent
    ''' <summary>
    ''' Maps USB ids to the identification registers to read and the device patterns to match;
    ''' loaded in the constructor and read by ScanDevice and CheckDeviceModel.
    ''' </summary>
    Private mTranslationTable As UsbIdTranslationTable
    ''' <summary>
    ''' Replies read for a different Modbus address on a shared USB device, keyed by that full
    ''' SlaveAddress; Receive stores and consumes them, and Send drops a stale one before a new
    ''' request.
    ''' </summary>
    Private mReceivedMessageQueue As IDictionary(Of String, Byte()) = New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Invoke id of the running scan, empty when no scan runs; ScanRequest compares incoming ids
    ''' with it and Close waits for it to clear.
    ''' </summary>
    Private mScanning As String = String.Empty
    ''' <summary>
    ''' Set by ScanRequest with the running id or by Close; CheckDeviceModel checks it before each
    ''' address and cancels the scan.
    ''' </summary>
    Private mScanStop As Boolean = False
    ''' <summary>
    ''' Progress counters: the total is 254 probes per USB device found, and the current count
    ''' advances by one per probed address.
    ''' </summary>
    Private mTotalScanningCount As Integer
    Private mNowScanningCount As Integer
    ''' <summary>
    ''' Trace task states kept in the task's TaskState: Init while the thread resolves the USB
    ''' handle, Recv while reading, End once the thread has finished. ReadTraceState reports End
    ''' when no task exists.
    ''' </summary>
    Private Const cInvTraceStateInit As UShort = &H0US
    Private Const cInvTraceStateRecv As UShort = &H2000US
    Private Const cInvTraceStateEnd As UShort = &HF000US
    ''' <summary>
    ''' Bits of the control field that ReadTraceState reports through mInvTraceLastCtrlField. The
    ''' trace thread sets END_OF_TRACE when a pack completes or a read-mode-1 trace ends, and sets
    ''' END_WAIT_TRIGGER when the drain after a read pass finds no data, clearing it whenever data
    ''' arrives.
    ''' </summary>
    Private CTRLFIELD_END_OF_TRACE As Byte = &H1
    Private CTRLFIELD_END_ABORTED As Byte = &H2
    Private CTRLFIELD_END_WAIT_TRIGGER As Byte = &H4
    ''' <summary>
    ''' Created by the first StartTraceA or StartTraceB and kept for the life of the channel; later
    ''' starts only resize and clear it. The trace thread writes data into it and the Get and Read
    ''' methods consume it.
    ''' </summary>
    Private mInvTraceBuffManager As InvTraceBuffManager = Nothing
    ''' <summary>
    ''' Current trace thread task; StopTrace sets it to Nothing only after the thread has signalled
    ''' that it stopped.
    ''' </summary>
    Private mInvTraceTask As SingleTaskEx = Nothing
    ''' <summary>
    ''' Control field bits since the last trace start; both start methods reset it to 0.
    ''' </summary>
    Private mInvTraceLastCtrlField As Byte = 0
    ''' <summary>
    ''' Settings of the last trace start, exposed through the read-only properties; the trace thread
    ''' reads the pack size from here through PackSize.
    ''' </summary>
    Private mIHITInvTraceChannel_UnitSize As Integer = 0
    Private mIHITInvTraceChannel_BuffSize As Integer = 0
    Private mIHITInvTraceChannel_PackSize As Integer = 0
    Private mIHITInvTraceChannel_TraceMode As Byte = 0
    Private mIHITInvTraceChannel_DispMode As Byte = 0
    ''' <summary>
    ''' Retry limit handed to the trace thread; reset to 5 on every trace start.
    ''' </summary>
    Private mIHITInvTraceChannel_RetryCountMax As Integer = 5
    ''' <summary>
    ''' Takes the channel parameter names registered for the Modbus USB protocol, the shared variant
    ''' list and the USB id translation table. A failure to read or deserialize the table propagates
    ''' out of the constructor, so no channel object is created.
    ''' </summary>
    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
        mChannelParameterNameList = mCommMainImpl.Parameter.VariablesList.GetValues(CommMainImpl.ModbusUSBName)
        mChannelParameterValueList = mCommMainImpl.Parameter.VariantList

        Dim cUsbIdTranslationTable As String = DocTemplate.ReadXmlTextFile("UsbIdTranslationTable.xml")
        mTranslationTable = New UsbIdTranslationTable
        mTranslationTable.Deserialize(cUsbIdTranslationTable)
    End Sub
#End Region
#Region "Delegate communication function"
    Public Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements Jigfdt.Fdt100.IFdtChannel.GetChannelParameters
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannel::GetChannelParameters")
        Return Nothing
    End Function
    ''' <summary>
    ''' The path is the parent's system tag and this channel's tag joined by a slash.
    ''' </summary>
    Public Function GetChannelPath() As String Implements Jigfdt.Fdt100.IFdtChannel.GetChannelPath
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannel::GetChannelPath")
        Return mCommMainImpl.SystemTag & "/" & mChannelTag
    End Function
    ''' <summary>
    ''' Channel parameters cannot be set through this interface; the call is logged and refused with
    ''' False.
    ''' </summary>
    Public Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannel.SetChannelParameters
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannel::SetChannelParameters")
        Return False
    End Function
    ''' <summary>
    ''' Records a new child device: its FDT parameters are read from the topology, its ModbusUSB
    ''' slaveId and slaveAddress are combined into the connection's SlaveAddress, and the connection
    ''' is stored under its system tag. A tag already present is ignored with a warning, and a frame
    ''' that does not load raises ArgumentException before anything is stored.
    ''' </summary>
    Public Sub OnAddChild(ByVal childsystemTag As String) Implements Jigfdt.Fdt100.IFdtChannelSubTopology.OnAddChild
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannelSubTopology::OnAddChild")
        If (mLinkedDtmList.ContainsKey(childsystemTag)) Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Already add")
            Exit Sub
        End If
        Dim conn As New DeviceConnection(Me, Me)
        conn.DeviceSystemTag = childsystemTag

        'Load Topology parameter.
        Dim t As IFdtTopology = mCommMainImpl.FdtContainer
        ' The DTM is fetched from the topology only long enough to read its FDT parameters and
        ' released right after, so each GetDtmForSystemTag here is paired with
        ' ReleaseDtmForSystemTag.
        Dim dtm As IDtmParameter = t.GetDtmForSystemTag(childsystemTag)
        Dim FdtFrame As String = dtm.GetParameters("FDT")
        Dim ret As Boolean = t.ReleaseDtmForSystemTag(childsystemTag)

        'Load frame
        Dim arrSchemas(2, 1) As String
        ' Rows pair a namespace prefix with a schema file under SchemaPath; mb is the prefix the
        ' XPath queries below use for the ModbusUSB element.
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "mb" : arrSchemas(1, 1) = "HITModbusAddressSchema.xml"
        arrSchemas(2, 0) = "" : arrSchemas(2, 1) = "DTMParameterSchema.xml"
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        ret = doc.LoadXmlDoc(FdtFrame)
        If ret = False Then Throw New ArgumentException("fieldbusFrame")

        Dim slaveAddress As String = doc.GetAttributeValue("//BusInformation/UserDefinedBus/mb:ModbusUSB/@slaveAddress")
        Dim slaveId As String = doc.GetAttributeValue("//BusInformation/UserDefinedBus/mb:ModbusUSB/@slaveId")
        ' SlaveAddress has four slash-separated parts, vid/pid/did from slaveId plus the Modbus
        ' address; slaveId 1000/2000/000000000001 and slaveAddress 3 give
        ' 1000/2000/000000000001/3.
        conn.SlaveAddress = slaveId & "/" & slaveAddress

        mLinkedDtmList.Add(childsystemTag, conn)
    End Sub


    ''' <summary>
    ''' Drops a child from the linked list; an unknown tag is only logged. Nothing is disconnected
    ''' here, which is why ValidateRemoveChild refuses children that are online.
    ''' </summary>
    Public Sub OnRemoveChild(ByVal childsystemTag As String) Implements Jigfdt.Fdt100.IFdtChannelSubTopology.OnRemoveChild
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannelSubTopology::OnRemoveChild")
        If (Not mLinkedDtmList.ContainsKey(childsystemTag)) Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Nothing a child concern with the systemTag")
            Exit Sub
        End If

        mLinkedDtmList.Remove(childsystemTag)
    End Sub
    ''' <summary>
    ''' Starts an asynchronous scan under invokeId, or, when that same invokeId is already scanning,
    ''' requests the scan to stop and returns True. While the channel is closed the container is
    ''' told scanning is unavailable and False is returned. Results arrive later through
    ''' OnScanResponse from ScanDevice.
    ''' </summary>
    Public Function ScanRequest(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannelSubTopology.ScanRequest
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannelSubTopology::ScanRequest")
        If mScanning = invokeId Then
            mScanStop = True
            Return True
        End If
        If Not mIsOpened Then
            'Scan discard
            CType(mCommMainImpl.FdtContainer, IDtmEvents).OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ScanNotAvailable)
            Return False
        End If
        ' The scan runs as a ThreadManager task, so this call returns at once.
        Dim task As New SingleTask("Category:Scan")
        task.Argument = Me
        task.StrategyDelegate = AddressOf ScanDevice
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        Return True
    End Function
    ''' <summary>
    ''' Allows a new child only while fewer than 32 are linked; the 33rd is refused and the
    ''' container shows an error message.
    ''' </summary>
    Public Function ValidateAddChild(ByVal childsystemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannelSubTopology.ValidateAddChild
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannelSubTopology::ValidateAddChild")
        If mLinkedDtmList.Count >= 32 Then
            Dim cDtmEvents As IDtmEvents = mCommMainImpl.FdtContainer
            cDtmEvents.OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.AddingDtmIsLimited)
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Count of linked dtm over")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Refuses removal of an unknown tag and of a child whose connection is currently online, so a
    ''' child must be disconnected before it can be removed.
    ''' </summary>
    Public Function ValidateRemoveChild(ByVal childsystemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannelSubTopology.ValidateRemoveChild
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtChannelSubTopology::ValidateRemoveChild")
        If (Not mLinkedDtmList.ContainsKey(childsystemTag)) Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "No dtm with the systemTag, not remove")
            Return False
        End If
        Dim conn As DeviceConnection = mLinkedDtmList.Item(childsystemTag)
        Dim commRef As String
        commRef = conn.CommunicationReference
        If commRef IsNot Nothing Then
            If mOnlineDtmList.ContainsKey(commRef) Then
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "Now online, no removable")
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Aborts the pending work of an online connection. The frame's first element under FDT must be
    ''' Abort and its communicationReference must be online, otherwise nothing happens; a frame that
    ''' fails to load raises ArgumentException.
    ''' </summary>
    Public Sub Abort(ByVal fieldbusFrame As String) Implements Jigfdt.Fdt100.IFdtCommunication.Abort
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::Abort")

        Dim arrSchemas(2, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "mb" : arrSchemas(1, 1) = "HITModbusAddressSchema.xml"
        arrSchemas(2, 0) = "" : arrSchemas(2, 1) = "HITModbusCommunicationSchema.xml"
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        Dim ret As Boolean = doc.LoadXmlDoc(fieldbusFrame)
        If ret = False Then Throw New ArgumentException("fieldbusFrame")

        Dim tagName As String = doc.GetXmlChildTagName("//FDT")
        Dim commRef As String = doc.GetAttributeValue("//@communicationReference")
        If mOnlineDtmList.ContainsKey(commRef) Then
            If tagName <> "Abort" Then Exit Sub
            mOnlineDtmList.Item(commRef).Abort()
        End If
    End Sub
    ''' <summary>
    ''' Returns the system tags of the node's parents from the topology's parent list; an empty
    ''' array means the topology knows no parent. A list frame that fails to load raises
    ''' ArgumentException.
    ''' </summary>
    Private Function GetParentSystemTag(ByVal systemTag As String) As String()
        Dim t As IFdtTopology = mCommMainImpl.FdtContainer
        Dim fieldbusFrame As String = t.GetParentNodes(systemTag)
        Dim arrSchemas(1, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "" : arrSchemas(1, 1) = "DTMSystemTagListSchema.xml"
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        Dim ret As Boolean = doc.LoadXmlDoc(fieldbusFrame)
        If ret = False Then Throw New ArgumentException("fieldbusFrame")
        Return doc.GetAttributesValue("//DtmParentList/DtmSystemTagList/DtmSystemTag/@systemTag")
    End Function

    ''' <summary>
    ''' Validates a connect frame and queues the connection. It returns False for a foreign protocol
    ''' id, a closed channel or an address conflict, throws ArgumentException for a malformed frame
    ''' or ModbusUSB element, and otherwise returns True once the connect task is queued; the
    ''' connection's outcome comes later through that task.
    ''' </summary>
    Public Function ConnectRequest(ByVal callBack As Jigfdt.Fdt100.IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.ConnectRequest
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::ConnectRequest")

        If callBack Is Nothing Then Throw New ArgumentNullException("callBack")

        ' The id is lower-cased before comparison, so a GUID written with upper-case letters still
        ' matches.
        If protocolId.ToLowerInvariant <> CommMainImpl.ModbusUSBUuid Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Protocol unmatch")
            Return False
        End If
        If mIsOpened = False Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Now offline, we can not have connection")
            Return False
        End If
        Dim conn As DeviceConnection
        Dim arrSchemas(3, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "fdtparam" : arrSchemas(1, 1) = "DTMParameterSchema.xml"
        arrSchemas(2, 0) = "mb" : arrSchemas(2, 1) = "HITModbusAddressSchema.xml"
        arrSchemas(3, 0) = "" : arrSchemas(3, 1) = "HITModbusCommunicationSchema.xml"
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        Dim ret As Boolean = doc.LoadXmlDoc(fieldbusFrame)
        If ret = False Then Throw New ArgumentException("fieldbusFrame")

        Dim systemTag As String = doc.GetAttributeValue("//ConnectRequest/@fdt:systemTag")
        Dim slaveAddress As String = doc.GetAttributeValue("//ConnectRequest/mb:ModbusUSB/@slaveAddress")
        Dim slaveId As String = doc.GetAttributeValue("//ConnectRequest/mb:ModbusUSB/@slaveId")
        Dim usbHeader As String = doc.GetAttributeValue("//ConnectRequest/mb:ModbusUSB/@usbHeader")
        ' slaveAddress is required, and usbHeader, when present, must be hex with an even number
        ' of digits, two per byte.
        If String.IsNullOrEmpty(slaveAddress) OrElse (Not (String.IsNullOrEmpty(usbHeader)) AndAlso (usbHeader.Length Mod 2) <> 0) Then
            Throw New ArgumentException("fieldbusFrame.mb:ModbusUSB")
        End If
        Dim slaveIdAddress As String = slaveId & "/" & slaveAddress
        ' A linked child reuses its stored connection. Any other tag must have a parent in the
        ' topology, unless it is the scan probe's tag, and gets a fresh connection; such a
        ' connection shares its parent's USB handle in Connect.
        If mLinkedDtmList.ContainsKey(systemTag) Then
            conn = mLinkedDtmList.Item(systemTag)
        Else
            Dim parentSystemTag As String() = GetParentSystemTag(systemTag)
            If (String.Compare(systemTag, "00000000-0000-0000-0000-000000000000") <> 0) AndAlso (parentSystemTag.Length = 0) Then
                Throw New ArgumentException("fieldbusFrame.systemTag")
            End If
            conn = New DeviceConnection(Me, Me)
            conn.DeviceSystemTag = systemTag
        End If
        ' Two checks against each online connection: the same full vid/pid/did/address is always a
        ' conflict, and the same vid/pid/did is one when both the new and the online connection
        ' are linked children, since each would add its own handle for that device in Connect.
        ' Children of children may share a device with their parent.
        For Each c As DeviceConnection In mOnlineDtmList.Values
            If c.SlaveAddress = slaveIdAddress Then
                Dim cDtmEvents As IDtmEvents = mCommMainImpl.FdtContainer
                cDtmEvents.OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ConflictSlaveAddress)
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "The address is conflicted")
                Return False
            End If
            ' The first three parts of the online SlaveAddress form its USB id, compared with
            ' slaveId exactly as the frame gives it.
            Dim cArr As String() = c.SlaveAddress.Split(New Char() {CChar("/")})
            Dim onlineUsbId As String = cArr(0) & "/" & cArr(1) & "/" & cArr(2)
            If onlineUsbId = slaveId AndAlso mLinkedDtmList.ContainsKey(systemTag) AndAlso mLinkedDtmList.ContainsKey(c.DeviceSystemTag) Then
                Dim cDtmEvents As IDtmEvents = mCommMainImpl.FdtContainer
                cDtmEvents.OnErrorMessage(mCommMainImpl.SystemTag, My.Resources.ConflictSlaveAddress)
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "The USB ID is conflicted")
                Return False
            End If
        Next

        ' Callback, address and header are set only after every check has passed, so a refused
        ' request leaves a linked connection unchanged.
        conn.FdtCommunicationEvents = callBack
        conn.SlaveAddress = slaveIdAddress
        conn.MessageHeaderByte = Nothing
        ' Each pair of hex digits becomes one header byte, so 0A1B gives {0x0A, 0x1B}; without a
        ' header the field stays Nothing and Receive finds the address byte at offset 0.
        If Not (String.IsNullOrEmpty(usbHeader)) Then
            Dim usbHeaderByteSize As Integer = usbHeader.Length \ 2
            Dim usbHeaderByte(usbHeaderByteSize - 1) As Byte
            usbHeaderByte.Initialize()
            For index As Integer = 0 To usbHeaderByteSize - 1
                usbHeaderByte(index) = Convert.ToByte(usbHeader.Substring(index * 2, 2), 16)
            Next
            conn.MessageHeaderByte = usbHeaderByte
        End If

        ' The connect runs as a ThreadManager task under invokeId; True here only means it was
        ' queued.
        Dim task As New SingleTask("Category:Connect")
        task.Argument = Nothing
        task.CallbackDelegate = Nothing
        task.StrategyDelegate = AddressOf conn.Connect
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        ret = True
        Return ret
    End Function
    ''' <summary>
    ''' Queues the disconnect of an online connection found by the frame's communicationReference;
    ''' an offline reference returns False with no task, and a frame that fails to load raises
    ''' ArgumentException.
    ''' </summary>
    Public Function DisconnectRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.DisconnectRequest
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::DisconnectRequest")

        Dim arrSchemas(3, 1) As String
        arrSchemas(0, 0) = "fdt" : arrSchemas(0, 1) = "FDTDataTypesSchema.xml"
        arrSchemas(1, 0) = "fdtparam" : arrSchemas(1, 1) = "DTMParameterSchema.xml"
        arrSchemas(2, 0) = "mb" : arrSchemas(2, 1) = "HITModbusAddressSchema.xml"
        arrSchemas(3, 0) = "" : arrSchemas(3, 1) = "HITModbusCommunicationSchema.xml"
        Dim doc As New XdrXmlDocument(arrSchemas, mCommMainImpl.SchemaPath)
        Dim ret As Boolean = doc.LoadXmlDoc(fieldbusFrame)
        If ret = False Then Throw New ArgumentException("fieldbusFrame")

        Dim commRef As String = doc.GetAttributeValue("//DisconnectRequest/@communicationReference")
        If Not mOnlineDtmList.ContainsKey(commRef) Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Now offline, disconnect is not necesary")
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "The communicationReference is " & vbCr & commRef)
            Return False
        End If

        Dim conn As DeviceConnection = mOnlineDtmList.Item(commRef)
        Dim task As New SingleTask("Category:Disconnect")
        task.Argument = Nothing
        task.StrategyDelegate = AddressOf conn.Disconnect
        mCommMainImpl.ThreadManager.Start(invokeId, task)
        ret = True
        Return ret
    End Function
    ''' <summary>
    ''' Fills the protocol template with this channel's protocol id and name.
    ''' </summary>
    Public Function GetSupportedProtocols() As String Implements Jigfdt.Fdt100.IFdtCommunication.GetSupportedProtocols
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::GetSupportedProtocols")

        Dim response As String = cSupportedProtocolResponse.Replace("@protocolId@", CommMainImpl.ModbusUSBUuid)
        response = response.Replace("@protocolName@", CommMainImpl.ModbusUSBName)
        Return response
    End Function

    ''' <summary>
    ''' Sequences are not supported: SequenceBegin, SequenceEnd and SequenceStart only log and
    ''' return False.
    ''' </summary>
    Public Function SequenceBegin(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceBegin
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::SequenceBegin")
        Return False
    End Function

    Public Function SequenceEnd(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceEnd
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::SequenceEnd")
        Return False
    End Function

    Public Function SequenceStart(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceStart
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::SequenceStart")
        Return False
    End Function

    ''' <summary>
    ''' Delegates to the shared StartTransaction with this channel's online list.
    ''' </summary>
    Public Function TransactionRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.TransactionRequest
        Return StartTransaction(mCommMainImpl, mOnlineDtmList, invokeId, fieldbusFrame)
    End Function

    ''' <summary>
    ''' Starts the transaction a frame asks of one of the channel's online connections. Every
    ''' channel's TransactionRequest goes through here.
    ''' </summary>
    Friend Shared Function StartTransaction(ByVal commMain As CommMainImpl, ByVal onlineDtmList As IDictionary(Of String, DeviceConnection), ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtCommunication::TransactionRequest at " & Date.Now.TimeOfDay.ToString)
        'Extract communication reference .
        Dim communicationReference As String
        Dim command As String

        ' Group 1 is the name of the first element after the opening FDT tag, which selects the
        ' request type; group 2 is the hex-and-dash communicationReference value. Because [\s\S]*
        ' is greedy, a frame with several communicationReference attributes yields the last one.
        Dim pattern As String = "<FDT[^>]*>[^<]*<(\w+)[\s\S]*communicationReference\s*=\s*""([0-9a-fA-F-]+)"""
        Dim reg As New Regex(pattern)
        Dim mt As Match = reg.Match(fieldbusFrame)
        If mt.Success = False Then
            SharedResource.TraceEvent(TraceEventType.Error, 0, fieldbusFrame)
            Throw New ArgumentException("fieldbusFrame")
        End If

        command = mt.Groups(1).Value

        communicationReference = mt.Groups(2).Value
        ' Frames for a connection that is not online are refused with False and no task.
        If Not onlineDtmList.ContainsKey(communicationReference) Then
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "No connected")
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "The communicationReference is " & vbCr & communicationReference)
            Return False
        End If

        Dim conn As DeviceConnection = onlineDtmList.Item(communicationReference)

        ' The task is named by the communication reference; each case below sets its argument and
        ' the DeviceConnection method to run.
        Dim task As New SingleTask(communicationReference)
        Dim PduReq As New PduData
        ' Each case parses its own attributes with a second regex and throws ArgumentException
        ' when they are missing or out of range.
        Select Case command
            Case "ReadCoilsReq"
                '   1             - Function Code
                '   2 bytes       - The first address of Entity
                '   2 bytes       - The number of Entity
                pattern = "<ReadCoilsReq\s(?:[^>]*startAddress\s*=\s*""(\d+)""|[^>]*quantity\s*=\s*""(\d+)""){2}"
                ' The (?:...|...){2} group lets the two attributes appear in either order while
                ' group 1 stays startAddress and group 2 quantity. Addresses in the frame are
                ' one-based, so 0 is rejected, as is a quantity of 0.
                Dim regCoil As New Regex(pattern)
                Dim mtCoil As Match = regCoil.Match(fieldbusFrame)
                If mtCoil.Success = False OrElse mtCoil.Groups(1).Value = "0" OrElse mtCoil.Groups(2).Value = "0" Then Throw New ArgumentException("fieldbusFrame.ReadCoilsReq")
                ' The one-based address becomes the zero-based PDU address: startAddress 1 and
                ' quantity 10 give a read from coil 0 of 10 coils, and objectCount 10 is what
                ' MakeCommResponse trims the returned bits to.
                Dim startAddressInt As UShort = UInt16.Parse(mtCoil.Groups(1).Value) - 1
                PduReq += FUNCCODE_READ_COILS
                PduReq += startAddressInt
                PduReq += UInt16.Parse(mtCoil.Groups(2).Value)
                PduReq.objectCount = UInt16.Parse(mtCoil.Groups(2).Value)

                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "ReadHoldingRegistersReq"
                ' ReadRegisterReq
                '   1             - Function Code
                '   2 bytes       - The first address of Entity
                '   2 bytes       - The number of Entity
                pattern = "ReadHoldingRegistersReq\s(?:[^>]*startAddress\s*=\s*""(\d+)""|[^>]*quantity\s*=\s*""(\d+)""){2}"
                ' Same layout as ReadCoilsReq: startAddress 100 and quantity 2 become PDU address
                ' 99 and count 2, and a zero in either attribute is rejected.
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse mtRead.Groups(1).Value = "0" OrElse mtRead.Groups(2).Value = "0" Then Throw New ArgumentException("fieldbusFrame.ReadHoldingRegistersReq")
                Dim startAddressInt As UShort = UInt16.Parse(mtRead.Groups(1).Value) - 1
                PduReq += FUNCCODE_READ_HOLDING_REGISTERS
                PduReq += startAddressInt
                PduReq += UInt16.Parse(mtRead.Groups(2).Value)
                PduReq.objectCount = UInt16.Parse(mtRead.Groups(2).Value)

                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "WriteSingleCoilReq"
                '   1             - Function Code
                '   2 bytes       - The first address of Entity
                '   2 bytes       - 
                pattern = "WriteSingleCoilReq\s(?:[^>]*outputAddress\s*=\s*""(\d+)""|[^>]*singleCoilValue\s*=\s*""(\d+)""){2}"
                ' Only the first character of singleCoilValue is added after the zero-based output
                ' address; objectCount stays 0 because the reply is checked with reqPdu.Compare
                ' rather than by an object count.
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse mtRead.Groups(1).Value = "0" OrElse String.IsNullOrEmpty(mtRead.Groups(2).Value) Then Throw New ArgumentException("fieldbusFrame.WriteSingleCoilReq")
                Dim startAddressInt As UShort = UInt16.Parse(mtRead.Groups(1).Value) - 1
                PduReq += FUNCCODE_WRITE_SINGLE_COIL
                PduReq += startAddressInt
                PduReq += mtRead.Groups(2).Value(0)
                PduReq.objectCount = 0

                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "WriteSingleRegisterReq"
                ' WriteSingleRegisterReq
                '   1             - Function Code
                '   2 bytes       - The first address of Entity
                '   2 bytes       - 
                pattern = "WriteSingleRegisterReq\s(?:[^>]*outputAddress\s*=\s*""(\d+)""|[^>]*singleRegister\s*=\s*""(\w+)""){2}"
                ' singleRegister must be hex whose length is a multiple of 4, four digits per
                ' register; the string is added to the PDU after the zero-based address.
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse mtRead.Groups(1).Value = "0" OrElse (String.IsNullOrEmpty(mtRead.Groups(2).Value) OrElse mtRead.Groups(2).Value.Length Mod 4 <> 0) Then Throw New ArgumentException("fieldbusFrame.WriteSingleRegisterReq")
                Dim startAddressInt As UShort = UInt16.Parse(mtRead.Groups(1).Value) - 1

                PduReq += FUNCCODE_WRITE_SINGLE_REGISTER
                PduReq += startAddressInt
                PduReq += mtRead.Groups(2).Value
                PduReq.objectCount = 0
                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "DiagnosticsReq"
                '   1             - Function Code
                '   2 bytes       - The first address of Entity
                '   2 bytes       - 
                pattern = "DiagnosticsReq\s(?:[^>]*diagnosticsSubFct\s*=\s*""(\w+)""|[^>]*diagnosticsData\s*=\s*""(\w+)""){2}"
                ' diagnosticsSubFct is hex and becomes a 16-bit value; diagnosticsData is hex
                ' pairs, one per byte. objectCount records the data byte count, so A537 gives 2
                ' and MakeCommResponse later needs at least 5 reply bytes and prints 2 data bytes.
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse mtRead.Groups(2).Value.Length Mod 2 <> 0 Then Throw New ArgumentException("fieldbusFrame.DiagnosticsReq")

                PduReq += FUNCCODE_DIAGNOSTICS
                PduReq += Convert.ToUInt16(mtRead.Groups(1).Value, 16)
                PduReq += mtRead.Groups(2).Value
                PduReq.objectCount = CInt(mtRead.Groups(2).Value.Length / 2)
                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "WriteMultipleCoilsReq"
                '2 bytes       - The first address of Entity
                '2 bytes       - The number of Entity
                '1 byte        - The byte count. The number can be divided by 8. 
                '            And if there is extra, add "1" to the value. 
                '            (This extra byte was not counted as the address number.)
                '   n  bytes  - The byte stream of test.
                '            For example the case of coil=15, then set "0xff 0x7f"
                pattern = "WriteMultipleCoilsReq\s(?:[^>]*outputAddress\s*=\s*""(\d+)""|[^>]*multipleCoilValues\s*=\s*""(\d+)""){2}"
                ' multipleCoilValues is a string of digits, one per coil in address order; its
                ' length is both the coil quantity and the basis of the byte count.
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse mtRead.Groups(1).Value = "0" OrElse String.IsNullOrEmpty(mtRead.Groups(2).Value) Then Throw New ArgumentException("fieldbusFrame.WriteMultipleCoilsReq")
                Dim startAddressInt As UShort = UInt16.Parse(mtRead.Groups(1).Value) - 1

                PduReq += FUNCCODE_WRITE_MULTIPLE_COILS
                PduReq += startAddressInt
                ' The quantity is the number of characters: 1011 gives 4 coils and, on the next
                ' step, a byte count of 1.
                PduReq += CType(mtRead.Groups(2).Value.Length, UShort)
                ' The byte count rounds up to whole bytes: 15 coils give 2 bytes, and 17 coils
                ' give 3.
                PduReq += CByte((mtRead.Groups(2).Value.Length + 7) \ 8)
                PduReq += mtRead.Groups(2).Value.ToCharArray
                PduReq.objectCount = 0
                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "WriteMultipleRegistersReq"
                '    2 bytes      - The first address of Entity (HighLow byte order)
                '    2 bytes      - The number count of Entity
                '    1 byte       - The byte count. (This is register count*2).
                '  n*2 bytes      - The value of Entries (HighLow byte order)
                pattern = "WriteMultipleRegistersReq\s(?:[^>]*outputAddress\s*=\s*""(\d+)""|[^>]*registerValues\s*=\s*""(\w+)""){2}"
                ' registerValues is hex with four digits per register: 00010002 gives quantity 2
                ' and byte count 4, followed by the hex string itself.
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse mtRead.Groups(1).Value = "0" OrElse String.IsNullOrEmpty(mtRead.Groups(2).Value) OrElse mtRead.Groups(2).Value.Length Mod 4 <> 0 Then Throw New ArgumentException("fieldbusFrame.WriteMultipleRegistersReq")
                Dim startAddressInt As UShort = UInt16.Parse(mtRead.Groups(1).Value) - 1

                PduReq += FUNCCODE_WRITE_MULTIPLE_REGISTERS
                PduReq += startAddressInt
                PduReq += CType(mtRead.Groups(2).Value.Length \ 4, UShort)
                PduReq += CByte(mtRead.Groups(2).Value.Length \ 2)
                PduReq += mtRead.Groups(2).Value
                PduReq.objectCount = 0
                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "ReadDeviceIdentificationReq"
                ' readDeviceIdCode is parsed as decimal and objectId as hex, each into one byte,
                ' after the encapsulated-transport function code and the MEI type; values above
                ' 255 or non-digit text make Byte.Parse throw.
                pattern = "ReadDeviceIdentificationReq\s(?:[^>]*readDeviceIdCode\s*=\s*""(\w+)""|[^>]*objectId\s*=\s*""(\w+)""){2}"
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False Then Throw New ArgumentException("fieldbusFrame.ReadDeviceIdentificationReq")
                PduReq += FUNCCODE_ENCAPSULATED_INTERFACE_TRANSPORT
                PduReq += MEITYPE_READ_DEVICE_IDENTIFICATION
                PduReq += CByte(Byte.Parse(mtRead.Groups(1).Value, Globalization.NumberStyles.Integer))
                PduReq += CByte(Byte.Parse(mtRead.Groups(2).Value, Globalization.NumberStyles.AllowHexSpecifier))
                PduReq.objectCount = 0
                task.Argument = PduReq
                task.StrategyDelegate = AddressOf conn.Transaction

            Case "PrivateModbusReq"
                ' privateRequest is a whole request as hex pairs, passed as raw bytes to
                ' conn.TransactionPrivate without a PduData: 0103 gives {0x01, 0x03}. An odd
                ' number of digits is rejected.
                pattern = "<PrivateModbusReq\s[^>]*privateRequest\s*=\s*""(\w+)"""
                Dim regRead As New Regex(pattern)
                Dim mtRead As Match = regRead.Match(fieldbusFrame)
                If mtRead.Success = False OrElse (mtRead.Groups(1).Value.Length Mod 2 <> 0) Then Throw New ArgumentException("fieldbusFrame.PrivateModbusReq")
                If mtRead.Groups(1).Value.Length Mod 2 <> 0 Then Throw New ArgumentException("fieldbusFrame.privateRequest")
                Dim size As Integer = CInt(mtRead.Groups(1).Value.Length / 2)
                Dim dd(size - 1) As Byte
                For index As Integer = 0 To size - 1
                    dd(index) = Convert.ToByte(mtRead.Groups(1).Value.Substring(index * 2, 2), 16)
                Next

                task.Argument = dd
                task.StrategyDelegate = AddressOf conn.TransactionPrivate

            ' Any other request element is refused with False.
            Case Else
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "No supported.")
                Return False
        End Select
        'Check task queue
        If commMain.ThreadManager.QueueCount > 160 Then
            Return False
        End If

        ' The transaction is started under the caller's invokeId.
        commMain.ThreadManager.Start(invokeId, task)
        Return True
    End Function
    ''' <summary>
    ''' Returns an empty fail-safe data frame for any system tag; SelectFBInstance always refuses.
    ''' </summary>
    Public Function GetFBInstanceData(ByVal systemTag As String) As String Implements Jigfdt.Fdt100.IFdtFunctionBlockData.GetFBInstanceData
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtFunctionBlockData::GetFBInstanceData")

        Dim response As String = "<?xml version=""1.0"" encoding=""utf-16"" ?>" _
        & "<FDT xmlns=""x-schema:FDTFailSafeDataSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""/>"

        Return response
    End Function

    Public Function SelectFBInstance(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtFunctionBlockData.SelectFBInstance
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtFunctionBlockData::SelectFBInstance")
        Return False

    End Function
#End Region
#Region "Function as a Channel"

    Friend Property ChannelName As String
        Get
            Return mChannelTag
        End Get
        Set(ByVal value As String)
            mChannelTag = value
        End Set
    End Property
    Friend ReadOnly Property ChannelParameterNameList() As String()
        Get
            Return mChannelParameterNameList
        End Get
    End Property
    Friend ReadOnly Property ChannelParameterValueList() As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)
        Get
            Return mChannelParameterValueList
        End Get
    End Property
    ''' <summary>
    ''' Both properties return the live dictionaries, so callers see and can change the channel's
    ''' own state.
    ''' </summary>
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
    Friend ReadOnly Property ProtocolId As String
        Get
            Return CommMainImpl.ModbusUSBUuid
        End Get
    End Property
    Friend ReadOnly Property ProtocolName As String
        Get
            Return CommMainImpl.ModbusUSBName
        End Get
    End Property
    Friend Sub Init() Implements IChannel.Init
    End Sub
    ''' <summary>
    ''' Open only creates the I/O lock in the signalled state, so the first WaitOne succeeds, and
    ''' marks the channel open; USB handles are opened per connection in Connect.
    ''' </summary>
    Friend Function Open() As Boolean Implements IChannel.Open
        mCommResourceLock = New System.Threading.AutoResetEvent(True)
        mIsOpened = True
        Return True
    End Function
    ''' <summary>
    ''' Close stops a running scan; mScanStop is checked before the next address is probed. It
    ''' waits up to 3 seconds for ScanDevice to clear mScanning, keeping the message pump running
    ''' meanwhile, and then clears mScanning itself.
    ''' </summary>
    Friend Function Close() As Boolean Implements IChannel.Close
        mScanStop = True
        Dim ts As TimeSpan
        Dim st As DateTime = DateTime.Now
        ts = TimeSpan.Zero
        While (ts.TotalMilliseconds < 3000) AndAlso (String.IsNullOrEmpty(mScanning) = False)
            ts = DateTime.Now.Subtract(st)
            Application.DoEvents()
        End While
        mScanning = String.Empty

        mIsOpened = False
        mCommResourceLock.Close()
        mCommResourceLock = Nothing
        ' Online connections are forgotten without disconnect replies, and every shared USB handle
        ' is closed without reset.
        mOnlineDtmList.Clear()
        For Each handle As IntPtr In mUsbHandleList.Values
            UnsafeNativeMethods.UsbClose(handle, False)
        Next
        mUsbHandleList.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Opens or reuses the USB handle for a connection and registers it online, returning the
    ''' confirmation or an error frame in response. A connection that is neither a linked child nor
    ''' the scan probe is a child of a child and needs its parent's handle to be open already; the
    ''' others open the device themselves.
    ''' </summary>
    Friend Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean Implements IChannel.Connect
        Dim ret As Boolean = False
        ' Waits at most 3 seconds for the I/O lock; on timeout nothing changes and a device-busy
        ' frame is returned.
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Try
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            ' SlaveAddress must have exactly the four parts vid/pid/did/address; otherwise the
            ' Catch below reports a data format fault.
            If ad.Length <> 4 Then Throw New ArgumentException("SlaveAddress in response")
            Dim slaveIdAddress As String = ad(0) & "/" & ad(1) & "/" & ad(2)
            If (String.Compare(conn.DeviceSystemTag, "00000000-0000-0000-0000-000000000000") <> 0) AndAlso (Not mLinkedDtmList.ContainsKey(conn.DeviceSystemTag)) Then
                SharedResource.TraceEvent(TraceEventType.Information, 0, "child following child")
                If mUsbHandleList.ContainsKey(slaveIdAddress) Then
                    response = cConnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
                    mOnlineDtmList.Add(conn.CommunicationReference, conn)
                    ret = True
                Else
                    SharedResource.TraceEvent(TraceEventType.Error, 0, "Parent Device is no connection")
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
                End If
            Else
                SharedResource.TraceEvent(TraceEventType.Information, 0, "child")
                ' The vid and pid parts are parsed as decimal numbers and the did part is passed
                ' as text; a returned value of -1 is treated as a failed open.
                Dim handle_usb As IntPtr = UnsafeNativeMethods.UsbOpen(UShort.Parse(ad(0)), UShort.Parse(ad(1)), ad(2))
                If handle_usb <> CType(-1, IntPtr) Then
                    ' Add throws if this vid/pid/did already has a handle, which the Catch turns
                    ' into a data format fault; the buffer is cleared so stale input is not taken
                    ' as the first reply.
                    mUsbHandleList.Add(slaveIdAddress, handle_usb)
                    UnsafeNativeMethods.UsbClearBuffer(handle_usb)
                    response = cConnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
                    mOnlineDtmList.Add(conn.CommunicationReference, conn)
                    ret = True
                Else
                    SharedResource.TraceEvent(TraceEventType.Error, 0, "To open is failed")
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault)
                End If
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault)
            Return False
        Finally
            ' The lock is released on every path, including the early Return in the Catch.
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Closes the connection's USB handle when it owns one and removes it, and for an owner also
    ''' every connection on that device, from the online list. An owner without an open handle gets
    ''' False and an error frame, and a lock not obtained within 3 seconds gives a device-busy
    ''' frame. resetFlag is passed through to UsbClose.
    ''' </summary>
    Friend Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean Implements IChannel.Disconnect
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Dim ret As Boolean
        Try
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            If ad.Length <> 4 Then Throw New ArgumentException("SlaveAddress in response")
            Dim slaveIdAddress As String = ad(0) & "/" & ad(1) & "/" & ad(2)
            ' Only the handle's owner, the scan probe or a linked child, closes the USB
            ' device. Closing it also removes every online connection whose address is on
            ' that vid/pid/did, since they all used the same handle. A child of a child only
            ' removes itself.
            If (String.Compare(conn.DeviceSystemTag, "00000000-0000-0000-0000-000000000000") = 0) Or (mLinkedDtmList.ContainsKey(conn.DeviceSystemTag)) Then
                ret = False
                If mUsbHandleList.ContainsKey(slaveIdAddress) Then
                    ' A failed UsbClose is only logged; the handle is still dropped from the list
                    ' and the disconnect counts as done.
                    ret = UnsafeNativeMethods.UsbClose(mUsbHandleList.Item(slaveIdAddress), resetFlag)
                    If ret = False Then
                        SharedResource.TraceEvent(TraceEventType.Warning, 0, "UsbClose is failed. it may incorrect the driver soft.")
                    End If
                    mUsbHandleList.Remove(slaveIdAddress)
                    ret = True
                    If mOnlineDtmList.ContainsKey(conn.CommunicationReference) Then
                        mOnlineDtmList.Remove(conn.CommunicationReference)
                    End If
                    ' The remaining connections are copied to an array first, since removing
                    ' entries while enumerating the dictionary's Values would invalidate the
                    ' enumerator; with none left the array is simply empty.
                    Dim aryParKeys(0 To mOnlineDtmList.Count - 1) As DeviceConnection
                    mOnlineDtmList.Values.CopyTo(aryParKeys, 0)
                    For Each da As DeviceConnection In aryParKeys
                        If da.SlaveAddress.StartsWith(slaveIdAddress & "/") Then
                            mOnlineDtmList.Remove(da.CommunicationReference)
                        End If
                    Next
                End If
            Else
                ret = True
                If mOnlineDtmList.ContainsKey(conn.CommunicationReference) Then
                    mOnlineDtmList.Remove(conn.CommunicationReference)
                End If
            End If

            If ret Then
                response = cDisconnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
            Else
                response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault)
            End If
        Finally
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes a request to the shared USB handle with a 500 ms timeout and succeeds only when every
    ''' byte was written. Without a handle for the device it returns False and leaves errorResp
    ''' empty. An unplug is reported in errorResp and rethrown to the caller; other exceptions
    ''' become an access-denied frame.
    ''' </summary>
    Friend Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Send
        Dim ret As Boolean = False
        errorResp = String.Empty
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Try
            ' A reply stashed earlier for this address belongs to an older request and is
            ' discarded before sending.
            If mReceivedMessageQueue.ContainsKey(conn.SlaveAddress) Then mReceivedMessageQueue.Remove(conn.SlaveAddress)


            Dim sendByte As Byte() = data
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            If ad.Length <> 4 Then Throw New ArgumentException("DeviceConnection.SlaveAddress")
            Dim slaveIdAddress As String = ad(0) & "/" & ad(1) & "/" & ad(2)
            If mUsbHandleList.ContainsKey(slaveIdAddress) Then
                Dim resSize As UInteger
                Dim timeout As UInteger = 500
                resSize = UnsafeNativeMethods.UsbSend(mUsbHandleList.Item(slaveIdAddress), sendByte, sendByte.Length, timeout)
                If resSize = sendByte.Length Then
                    ret = True
                Else
                    errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
                End If
            End If

        Catch ex As UnplugedException
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Throw
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
            Return False
        Finally
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Returns the reply for this connection: a stashed one if present, otherwise one read of up to
    ''' 64 bytes with a 1-second timeout. A read whose address byte names another Modbus address on
    ''' the same device is stashed for that address and reported here as a guard-time timeout. An
    ''' unplug is rethrown after setting errorResp.
    ''' </summary>
    Friend Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Receive
        Dim ret As Boolean = False
        errorResp = String.Empty
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Try
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            If ad.Length <> 4 Then Throw New ArgumentException("DeviceConnection.SlaveAddress")
            Dim slaveIdAddress As String = ad(0) & "/" & ad(1) & "/" & ad(2)
            ' A reply read earlier for another Modbus address on the same USB device is stored
            ' under that address's full SlaveAddress. One waiting for this connection is the
            ' reply, and the device is not read.
            If mReceivedMessageQueue.ContainsKey(conn.SlaveAddress) Then
                data = mReceivedMessageQueue.Item(conn.SlaveAddress)
                mReceivedMessageQueue.Remove(conn.SlaveAddress)
                ret = True
            ElseIf mUsbHandleList.ContainsKey(slaveIdAddress) Then
                Dim recvSize As UInteger
                Dim timeout As UInteger
                Dim receiveByte As Byte()
                Dim headerLen As Integer = 0
                If Not (conn.MessageHeaderByte Is Nothing) Then
                    headerLen = conn.MessageHeaderByte.Length
                End If
                timeout = 1000
                ' A single 64-byte buffer is read per call; data is the whole buffer, not trimmed
                ' to recvSize, so the reply's own length fields decide how much of it is used.
                ReDim receiveByte(64 - 1)
                recvSize = UnsafeNativeMethods.UsbReceive(mUsbHandleList.Item(slaveIdAddress), receiveByte, receiveByte.Length, timeout)
                ' At least the header plus 4 bytes must arrive; shorter reads count as a timeout.
                If recvSize >= 4 + headerLen Then
                    ' The address byte follows the header: with a 2-byte header it is
                    ' receiveByte(2), and it must equal the fourth part of SlaveAddress, such as 3
                    ' for 1000/2000/000000000001/3.
                    Dim realSendSource As Byte = receiveByte(0 + headerLen)
                    If realSendSource = Byte.Parse(ad(3)) Then
                        data = receiveByte
                        ret = True
                    Else
                        ' Stashed under vid/pid/did plus the sender's address; if a reply for that
                        ' address is already waiting, the new one is dropped.
                        Dim al_key As String = slaveIdAddress & "/" & realSendSource.ToString
                        If Not mReceivedMessageQueue.ContainsKey(al_key) Then
                            mReceivedMessageQueue.Add(al_key, receiveByte)
                        End If
                        errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
                        ret = False
                    End If

                Else

                    errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
                End If
            Else
                errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            End If

        Catch ex As UnplugedException
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Throw
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
            Return False
        Finally
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Sends a non-Modbus USB request chosen by type: a vendor request with one byte in data, raw
    ''' bytes with a 500 ms send timeout, or the start or stop of background bulk transfer, where
    ''' start clears the input buffer first and stop clears it afterwards. Without a handle it
    ''' returns False with errorResp empty.
    ''' </summary>
    Friend Function SendPrivate(ByVal conn As DeviceConnection, ByVal type As Integer, ByVal data As Object, ByRef errorResp As String) As Boolean Implements IChannel.SendPrivate
        Dim ret As Boolean = False
        errorResp = String.Empty
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Try
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            If ad.Length <> 4 Then Throw New ArgumentException("DeviceConnection.SlaveAddress")
            Dim slaveIdAddress As String = ad(0) & "/" & ad(1) & "/" & ad(2)

            If mUsbHandleList.ContainsKey(slaveIdAddress) Then
                Select Case type
                    Case UsbRequestType.VendorRequest
                        ' data must be a boxed Byte here and a Byte array for DataRequest; any
                        ' other type makes CType throw, which the Catch reports as access denied.
                        ret = UnsafeNativeMethods.UsbVendorRequest(mUsbHandleList(slaveIdAddress), CType(data, Byte))
                        If ret = False Then
                            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
                        End If
                    Case UsbRequestType.DataRequest
                        Dim resSize As UInteger
                        Dim timeout As UInteger = 500
                        resSize = UnsafeNativeMethods.UsbSend(mUsbHandleList(slaveIdAddress), CType(data, Byte()), CType(data, Byte()).Length, timeout)
                        If resSize = CType(data, Byte()).Length Then
                            ret = True
                        Else
                            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrTimeOutGuardTime)
                        End If
                    Case UsbRequestType.BackgroundStartRequest
                        UnsafeNativeMethods.UsbClearBuffer(mUsbHandleList(slaveIdAddress))
                        ret = UnsafeNativeMethods.Husbd_BulkStart(mUsbHandleList(slaveIdAddress))
                    Case UsbRequestType.BackgroundStopRequest
                        ret = UnsafeNativeMethods.Husbd_BulkStop(mUsbHandleList(slaveIdAddress))
                        UnsafeNativeMethods.UsbClearBuffer(mUsbHandleList(slaveIdAddress))
                    Case Else
                        Throw New ArgumentException("type")
                End Select

            End If

        Catch ex As UnplugedException
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Throw
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
            Return False
        Finally
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Reads up to size bytes with a 100 ms timeout and trims the array to what arrived; zero bytes
    ''' give an empty array and still return True.
    ''' </summary>
    Friend Function ReceivePrivate(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivate
        Dim ret As Boolean = False
        Dim slaveIdAddress As String = String.Empty
        errorResp = String.Empty
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Try
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            If ad.Length <> 4 Then Throw New ArgumentException("DeviceConnection.SlaveAddress")
            slaveIdAddress = ad(0) & "/" & ad(1) & "/" & ad(2)
            If mUsbHandleList.ContainsKey(slaveIdAddress) Then
                Dim recvSize As UInteger
                Dim timeout As UInteger = 100
                Dim receiveByte As Byte()
                ReDim receiveByte(size - 1)
                recvSize = UnsafeNativeMethods.UsbReceive(mUsbHandleList.Item(slaveIdAddress), receiveByte, receiveByte.Length, timeout)
                Array.Resize(receiveByte, recvSize)
                data = receiveByte
                ret = True

            Else
                errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            End If

        Catch ex As UnplugedException
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Throw
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
            Return False
        Finally
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Asks how many bytes the driver holds, caps that at 10944, and reads them only when at least
    ''' size bytes are waiting; otherwise data becomes an empty array. Both outcomes return True, so
    ''' callers check the length of data.
    ''' </summary>
    Friend Function ReceivePrivateForBackground(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivateForBackground
        Dim ret As Boolean = False
        Dim slaveIdAddress As String = String.Empty
        errorResp = String.Empty
        Dim signaled As Boolean = mCommResourceLock.WaitOne(3000, False)
        If Not signaled Then
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceBusy)
            Return False
        End If
        Try
            Dim slaveAddress As String = conn.SlaveAddress
            Dim ad() As String = slaveAddress.Split(New Char() {CChar("/")})
            If ad.Length <> 4 Then Throw New ArgumentException("DeviceConnection.SlaveAddress")
            slaveIdAddress = ad(0) & "/" & ad(1) & "/" & ad(2)

            If mUsbHandleList.ContainsKey(slaveIdAddress) Then
                Dim recvSize As UInteger
                Dim retSize As UInteger
                Dim timeout As UInteger = 100
                Dim receiveByte As Byte()
                retSize = UnsafeNativeMethods.UsbReceivedSize(mUsbHandleList.Item(slaveIdAddress))

                If 10944 < retSize Then
                    retSize = 10944
                End If

                If 0 <> retSize AndAlso retSize >= size Then
                    ReDim receiveByte(retSize - 1)
                    recvSize = UnsafeNativeMethods.UsbReceive(mUsbHandleList.Item(slaveIdAddress), receiveByte, receiveByte.Length, timeout)
                    data = receiveByte
                Else
                    Array.Resize(data, 0)
                End If

                ret = True

            Else
                errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            End If

        Catch ex As UnplugedException
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDeviceNotFound)
            Throw
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            errorResp = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrAccessDenied)
            Return False
        Finally
            mCommResourceLock.Set()
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Scan worker: lists the USB devices of the driver class through WMI, probes each one whose
    ''' USB id is in the translation table, and sends one scan response with every recognised
    ''' device. Progress is reported throughout, and a stop or any exception ends the probing but
    ''' still sends the response with what was found so far.
    ''' </summary>
    Private Sub ScanDevice(ByVal invokeId As String, ByVal args As Object)
        ' Marks the scan as running under this id and clears any earlier stop request, so a
        ' ScanRequest with the same id now stops it.
        mScanning = invokeId
        mScanStop = False
        Dim cDtmEvents As IDtmEvents = mCommMainImpl.FdtContainer
        Dim usbAddress As String = String.Empty
        Dim stringBuilder As String = String.Empty

        Try
            Dim objectSearcher As New ManagementObjectSearcher

            ' Selects Win32_PnPEntity entries whose ClassGuid is either of the two driver class
            ' GUIDs; Get is called once for the count and again for the loop.
            Dim objectQuery As New ObjectQuery("Select * From Win32_PnPEntity Where ClassGuid = '" & _
                 UnsafeNativeMethods.UsbDriverClassGUID & "' Or ClassGuid = '" & ObsoleteUnsafeMethods.UsbDriverClassGUID & "'")
            objectSearcher.Query = objectQuery
            ' Each device is budgeted 254 probes, so with two devices the total is 508 and 127
            ' probes show 25%.
            mTotalScanningCount = objectSearcher.Get.Count * 254
            mNowScanningCount = 0
            cDtmEvents.OnProgress(mCommMainImpl.SystemTag, "Scanning device on USB", 0, True)
            For Each usbDevice As ManagementObject In objectSearcher.Get
                usbAddress = usbDevice.Item("DeviceID").ToString
                ' A PnP DeviceID has the form USB\VID_xxxx&PID_yyyy\instance; part 1 after
                ' splitting on backslash is VID_xxxx&PID_yyyy, the form each table entry's UsbId
                ' is compared with.
                Dim usbIdAddress As String() = usbAddress.Split(New Char() {CChar("\")})
                If usbIdAddress.Length >= 3 Then
                    For Each translationDevice As UsbIdTranslationTable_UsbDevice In mTranslationTable.Items
                        If translationDevice.UsbId = usbIdAddress(1) Then
                            'Check model
                            Dim scannedDevice As UsbIdTranslationTable_ScanDevice = CheckDeviceModel(usbAddress, translationDevice)
                            If Not IsNothing(scannedDevice) Then
                                Dim sb_variant As String = String.Empty
                                For index As Integer = 0 To scannedDevice.Items.Length - 1
                                    sb_variant &= String.Format(cScanResponseVarItem, scannedDevice.Items(index).Idref, scannedDevice.Items(index).Value)
                                Next
                                Dim intVal As Integer
                                Dim vid_pid_did As String()
                                ' Splitting on both backslash and ampersand gives USB, VID_xxxx,
                                ' PID_yyyy and the instance id; Substring(4) drops the VID_ and
                                ' PID_ prefixes and the rest is parsed as hex, so VID_0010 gives
                                ' vid 16.
                                vid_pid_did = usbAddress.Split(New Char() {CChar("\"), CChar("&")})
                                intVal = Int32.Parse(vid_pid_did(1).Substring(4), NumberStyles.HexNumber)
                                Dim vid As String = intVal.ToString
                                intVal = Int32.Parse(vid_pid_did(2).Substring(4), NumberStyles.HexNumber)
                                Dim pid As String = intVal.ToString
                                Dim did As String = vid_pid_did(3)
                                If vid_pid_did.Length <> 4 Then
                                    did = String.Format("{0:D12}", 1)
                                End If

                                ' The found Modbus address fills busAddress and both slaveAddress
                                ' attributes; slaveId is vid/pid in decimal followed by the
                                ' instance id.
                                stringBuilder += String.Format(cScanResponseItem, _
                                                               scannedDevice.ManufactureId, scannedDevice.DeviceTypeId, scannedDevice.SubDeviceType, scannedDevice.ResultModbusAddress, _
                                                               scannedDevice.ResultModbusAddress, vid & "/" & pid & "/" & did, scannedDevice.ResultModbusAddress, _
                                                               translationDevice.UsbHeader, sb_variant)
                            End If
                        End If
                        ' Progress is also refreshed after each translation entry, using the count
                        ' CheckDeviceModel has advanced.
                        cDtmEvents.OnProgress(mCommMainImpl.SystemTag, "Scanning device on USB", CShort(mNowScanningCount * 100 / mTotalScanningCount), True)
                    Next
                End If
            Next
        Catch ex As Exception
            ' A stopped scan arrives here as the OperationCanceledException from CheckDeviceModel
            ' and is only logged, like any other error.
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        ' This point is reached even after a stop or an error: the final 100% progress and the
        ' scan response are sent. mScanning is then cleared, so a later ScanRequest with the
        ' same id starts a new scan.
        cDtmEvents.OnProgress(mCommMainImpl.SystemTag, "Scanning device on USB", 100, False)
        Dim response As String = cScanResponseFrame.Replace("@detectDeviceItems@", stringBuilder)
        cDtmEvents.OnScanResponse(invokeId, response)
        mScanning = String.Empty
    End Sub
    ''' <summary>
    ''' The interface members forward to the Shared builders of the same name, which need no channel
    ''' instance.
    ''' </summary>
    Private Function MakeChannelCommResponse(ByVal conn As DeviceConnection, ByVal respPdu As Byte(), ByVal reqPdu As PduData) As String Implements IChannel.MakeCommResponse
        Return MakeCommResponse(conn, respPdu, reqPdu)
    End Function

    ''' <summary>
    ''' Turns a Modbus reply PDU into the matching XML reply. The first byte selects the case: a
    ''' normal function code gives a ...Rsp element after length and echo checks, a function code
    ''' with 0x80 added, as Modbus marks exceptions, gives ModbusExceptionRsp with the exception
    ''' code, and a malformed reply gives an error frame carrying its bytes. reqPdu supplies the
    ''' object count or the values to compare against.
    ''' </summary>
    Friend Shared Function MakeCommResponse(ByVal conn As DeviceConnection, ByVal respPdu As Byte(), ByVal reqPdu As PduData) As String
        Dim response As String = Nothing
        Dim code As Byte
        code = respPdu(0)
        Select Case code
            Case FUNCCODE_READ_COILS 'Rsp
                response = cTransactResponse.Replace("@command@", "ReadCoilsRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                ' The reply needs its byte count plus 2 bytes, and the byte count must cover the
                ' requested coils: 10 coils need a byte count of at least 2, since 2 * 8 = 16 >=
                ' 10.
                If respPdu.Length >= respPdu(1) + 2 AndAlso respPdu(1) * 8 >= reqPdu.objectCount Then
                    Dim cnt As Byte = respPdu(1)
                    Dim st As String = String.Empty
                    ' Modbus packs coils least significant bit first, so each byte's 8-digit
                    ' binary form is reversed: 0x05 is 00000101 and becomes 10100000, meaning
                    ' coils 1 and 3 are on. The joined string is then cut to the requested count.
                    For i As Integer = 1 To cnt
                        Dim s As String = Convert.ToString(respPdu(i + 1), 2)
                        s = s.PadLeft(8, "0"c)
                        Dim cArr As Char() = s.ToCharArray
                        Array.Reverse(cArr, 0, 8)
                        st = st + New String(cArr)
                    Next
                    st = st.Substring(0, reqPdu.objectCount)
                    response = response.Replace("@attribute1@", "multipleCoilValues=""" & st & """")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case FUNCCODE_READ_HOLDING_REGISTERS 'Rsp
                response = cTransactResponse.Replace("@command@", "ReadHoldingRegistersRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                ' Each register byte becomes two lower-case hex digits in order, so bytes 0x01
                ' 0x2C give 012c; the reply's byte count decides how many bytes are printed.
                If respPdu.Length >= respPdu(1) + 2 Then
                    Dim cnt As Byte = respPdu(1)
                    Dim st As String = String.Empty
                    For i As Integer = 1 To cnt
                        st += Convert.ToString(respPdu(i + 1), 16).PadLeft(2, "0"c)
                    Next
                    response = response.Replace("@attribute1@", "registerValues=""" & st & """")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case FUNCCODE_WRITE_SINGLE_COIL 'Rsp
                response = cTransactResponse.Replace("@command@", "WriteSingleCoilRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                ' Write replies must be at least 5 bytes and pass reqPdu.Compare called with
                ' offset 1 and count 4; Modbus write replies repeat the request's address and
                ' value or quantity. The reply element then carries no data.
                If respPdu.Length >= 5 AndAlso (reqPdu.Compare(respPdu, 1, 4)) Then
                    response = response.Replace("@attribute1@", "")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)

                End If
            Case FUNCCODE_WRITE_SINGLE_REGISTER 'Rsp
                response = cTransactResponse.Replace("@command@", "WriteSingleRegisterRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 5 AndAlso (reqPdu.Compare(respPdu, 1, 4)) Then
                    response = response.Replace("@attribute1@", "")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)

                End If
            Case FUNCCODE_DIAGNOSTICS  'Rsp
                response = cTransactResponse.Replace("@command@", "DiagnosticsRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                ' The reply needs the function code, two sub-function bytes and as many data bytes
                ' as the request sent; sub-function and data come back as lower-case hex, such as
                ' 0000 and a537.
                If respPdu.Length >= 3 + reqPdu.objectCount Then
                    Dim sData As String
                    Dim sSubF As String = String.Empty

                    sSubF += Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c)
                    sSubF += Convert.ToString(respPdu(2), 16).PadLeft(2, "0"c)
                    sData = String.Empty
                    For i As Integer = 1 To reqPdu.objectCount
                        sData += Convert.ToString(respPdu(i + 2), 16).PadLeft(2, "0"c)
                    Next
                    response = response.Replace("@attribute1@", "diagnosticsSubFct=""" & sSubF & """ diagnosticsData=""" & sData & """")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case FUNCCODE_WRITE_MULTIPLE_COILS  'Rsp
                response = cTransactResponse.Replace("@command@", "WriteMultipleCoilsRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 5 AndAlso (reqPdu.Compare(respPdu, 1, 4)) Then
                    response = response.Replace("@attribute1@", "")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case FUNCCODE_WRITE_MULTIPLE_REGISTERS  'Rsp
                response = cTransactResponse.Replace("@command@", "WriteMultipleRegistersRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 5 AndAlso (reqPdu.Compare(respPdu, 1, 4)) Then
                    response = response.Replace("@attribute1@", "")
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If

            Case FUNCCODE_ENCAPSULATED_INTERFACE_TRANSPORT  'Rsp
                response = cReadDeviceIdResponse.Replace("@command@", "ReadDeviceIdentificationRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                ' Reply layout after the function code: MEI type, read code, conformity level,
                ' more-follows, next object id, object count at index 6, then for each object an
                ' id byte, a length byte and the value bytes.
                If respPdu.Length >= 7 Then
                    ' dataSize is the length the objects claim: one object with a 3-byte value
                    ' gives 7 + 2 + 3 = 12, and the reply must be at least that long before any
                    ' object is read.
                    Dim dataSize As Integer = 7
                    For i As Integer = 0 To respPdu(6) - 1
                        ' An object cut short counts as length 0, which leaves dataSize past the
                        ' reply and so gives the error frame below.
                        Dim length As Byte = If(dataSize + 1 < respPdu.Length, respPdu(dataSize + 1), CByte(0))
                        dataSize += (2 + length)
                    Next

                    If respPdu.Length >= dataSize Then
                        Dim readDeviceIdCode As Byte = respPdu(2)
                        Dim conformityLevel As Byte = respPdu(3)
                        Dim followFlag As String = "0"
                        ' 0xFF in the more-follows byte becomes 1; any other value becomes 0.
                        If respPdu(4) = &HFF Then
                            followFlag = "1"
                        End If
                        Dim objectId As Byte = respPdu(5)
                        Dim numberOfObjects As Byte = respPdu(6)

                        Dim sPtr As Integer = 7
                        Dim objectList As String = String.Empty
                        For idx As Integer = 0 To numberOfObjects - 1
                            Dim objectId2 As Byte = respPdu(sPtr)
                            Dim dataLen As Byte = respPdu(sPtr + 1)
                            Dim dt As String = String.Empty
                            For dataIdx As Integer = 0 To dataLen - 1
                                dt &= Convert.ToString(respPdu(sPtr + 2 + dataIdx), 16).PadLeft(2, "0"c)
                            Next

                            objectList &= "<IdentificationObject objectId=""" & objectId2.ToString & """ objectValue=""" & dt & """" & "/>"
                            sPtr += 2 + dataLen
                        Next
                        response = response.Replace("@readDeviceIdCode@", readDeviceIdCode.ToString)
                        ' Conformity level and next object id are written in hex, the read code
                        ' and object count in decimal, and each object value as hex pairs.
                        response = response.Replace("@conformityLevel@", Convert.ToString(conformityLevel, 16))
                        response = response.Replace("@moreFollows@", followFlag.ToString)
                        response = response.Replace("@nextObjectId@", Convert.ToString(objectId, 16))
                        response = response.Replace("@numberOfObjects@", numberOfObjects.ToString)
                        response = response.Replace("@objectList@", objectList)
                    Else
                        'Err response
                        response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                    End If
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If

            ' Exception replies hold the function code plus 0x80 and one exception code byte,
            ' written as two hex digits; the modbusService name follows from the function code, so
            ' 0x83 with code 02 gives ReadHoldingRegisters and 02.
            Case &H81 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""ReadCoils"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &H83 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""ReadHoldingRegisters"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &H85 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""WriteSingleCoil"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &H86 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""WriteSingleRegister"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &H88 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""Diagnostics"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &H8F 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""WriteMultipleCoils"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &H90 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""WriteMultipleRegisters"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            Case &HAB 'Excep.
                response = cTransactResponse.Replace("@command@", "ModbusExceptionRsp")
                response = response.Replace("@communicationReference@", conn.CommunicationReference)
                If respPdu.Length >= 2 Then
                    Dim s As String = "modbusService=""ReadDeviceIdentification"" modbusExceptionCode=""" & _
                            Convert.ToString(respPdu(1), 16).PadLeft(2, "0"c) & """"
                    response = response.Replace("@attribute1@", s)
                Else
                    'Err response
                    response = MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
                End If
            ' Any other first byte, including exception codes of functions not listed above,
            ' returns an error frame carrying the reply bytes.
            Case Else
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "No supported.")
                Return MakeCommErrResponse(conn, CommunicationErrorArgs.ErrDataFormatFault, respPdu)
        End Select
        Return response
    End Function

    Private Function MakeChannelCommResponsePrivate(ByVal conn As DeviceConnection, ByVal respData() As Byte) As String Implements IChannel.MakeCommResponsePrivate
        Return MakeCommResponsePrivate(conn, respData)
    End Function

    ''' <summary>
    ''' Wraps a private reply as upper-case hex pairs without separators, so {0x01, 0xAB} gives
    ''' 01AB; a null array gives an empty privateResponse.
    ''' </summary>
    Friend Shared Function MakeCommResponsePrivate(ByVal conn As DeviceConnection, ByVal respData() As Byte) As String
        Dim response As String = Nothing
        response = cTransactResponse.Replace("@command@", "PrivateModbusRsp")
        response = response.Replace("@communicationReference@", conn.CommunicationReference)
        Dim s As String = String.Empty
        If Not (respData Is Nothing) Then
            s = BitConverter.ToString(respData, 0, respData.Length).Replace("-", "")
        End If
        response = response.Replace("@attribute1@", "privateResponse=""" & s & """")
        Return response

    End Function

    Private Function MakeChannelCommErrResponse(ByVal conn As DeviceConnection, ByVal type As Integer, Optional ByVal data() As Byte = Nothing) As String Implements IChannel.MakeCommErrResponse
        Return MakeCommErrResponse(conn, type, data)
    End Function

    ''' <summary>
    ''' Builds the communication error frame for a connection's system tag; type is looked up by
    ''' value in CommunicationErrorArgs for the symbol. When data is given, each byte is appended in
    ''' hex without padding, so {0x83, 0x02} gives errorCode 832.
    ''' </summary>
    Friend Shared Function MakeCommErrResponse(ByVal conn As DeviceConnection, ByVal type As Integer, Optional ByVal data() As Byte = Nothing) As String
        Dim response As String = Nothing
        Dim ErrCode As String
        ErrCode = System.Enum.GetName(GetType(CommunicationErrorArgs), type)
        Dim response_error As String = String.Empty
        If Not (data Is Nothing) Then
            response_error = "errorCode="""
            For index As Integer = 0 To data.Length - 1
                response_error &= Convert.ToString(data(index), 16)
            Next
            response_error &= """"
        End If
        response = cCommErrResponse.Replace("@systemTag@", conn.DeviceSystemTag)
        response = response.Replace("@errorSymbol@", ErrCode)
        response = response.Replace("@errorCodeAttribute@", response_error)
        Return response
    End Function


    ''' <summary>
    ''' Refreshes a linked child's address from its current DTM parameters: the parsed parameters
    ''' are kept on the connection, and SlaveAddress and the header bytes are rebuilt from the
    ''' UserDefinedBus section. Unknown tags are ignored; a missing UserDefinedBus throws after the
    ''' parameters have been stored.
    ''' </summary>
    Public Sub ReadChildAddress(ByVal systemTag As String) Implements IChannel.ReadChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then
            Exit Sub
        End If

        'Load Topology parameter.
        Dim dtm As IDtm = CType(mCommMainImpl.FdtContainer, IFdtTopology).GetDtmForSystemTag(systemTag)
        Dim FdtFrame As String = CType(dtm, IDtmParameter).GetParameters("FDT")
        ' Same get-then-release pairing with the topology as in OnAddChild.
        Dim ret As Boolean = CType(mCommMainImpl.FdtContainer, IFdtTopology).ReleaseDtmForSystemTag(systemTag)
        Dim dtmParam As New DtmParameter
        dtmParam.CommMain = Nothing
        dtmParam.Init(FdtFrame)

        mLinkedDtmList.Item(systemTag).ConnectedDtmParameter = dtmParam

        If dtmParam.UserDefinedBus Is Nothing Then Throw New ArgumentException("fieldbusFrame.UserDefinedBus")
        mLinkedDtmList.Item(systemTag).SlaveAddress = dtmParam.UserDefinedBus.slaveId & "/" & dtmParam.UserDefinedBus.slaveAddress.ToString
        mLinkedDtmList.Item(systemTag).MessageHeaderByte = dtmParam.UserDefinedBus.usbHeader
    End Sub

    ''' <summary>
    ''' Writes a new bus information frame into a linked child's DTM; unknown tags are ignored. The
    ''' connection's cached SlaveAddress is not changed here; ReadChildAddress rebuilds it from the
    ''' DTM.
    ''' </summary>
    Friend Sub WriteChildAddress(ByVal systemTag As String, ByVal fieldbusFrame As String) Implements IChannel.WriteChildAddress
        If Not mLinkedDtmList.ContainsKey(systemTag) Then
            Exit Sub
        End If

        'Load Topology parameter.
        Dim dtm As IDtm = CType(mCommMainImpl.FdtContainer, IFdtTopology).GetDtmForSystemTag(systemTag)
        Dim ret As Boolean = CType(dtm, IDtmParameter).SetParameters("FDT/DtmDevice/BusInformation", fieldbusFrame)
        ret = CType(mCommMainImpl.FdtContainer, IFdtTopology).ReleaseDtmForSystemTag(systemTag)
    End Sub

#End Region

#Region "Function as a Channel IHITInvTraceChannel"

    ''' <summary>
    ''' Read-only copies of the settings given to the last StartTraceA or StartTraceB.
    ''' </summary>
    Friend ReadOnly Property UnitSize() As Integer
        Get
            Return mIHITInvTraceChannel_UnitSize
        End Get
    End Property

    Friend ReadOnly Property BuffSize() As Integer
        Get
            Return mIHITInvTraceChannel_BuffSize
        End Get
    End Property

    Friend ReadOnly Property PackSize() As Integer
        Get
            Return mIHITInvTraceChannel_PackSize
        End Get
    End Property

    Friend ReadOnly Property TraceMode() As Byte
        Get
            Return mIHITInvTraceChannel_TraceMode
        End Get
    End Property

    Friend ReadOnly Property DispMode() As Byte
        Get
            Return mIHITInvTraceChannel_DispMode
        End Get
    End Property

    Friend ReadOnly Property RetryCountMax() As Integer
        Get
            Return mIHITInvTraceChannel_RetryCountMax
        End Get
    End Property

    ''' <summary>
    ''' Reads trace bytes: len's incoming value, as a 16-bit count, goes to ReadTraceInfoOrPackBuff
    ''' and is replaced by its result. moreData is only ever set to True, when a pack is queued or a
    ''' whole sample is buffered, so callers pass it as False. A len above 65535 makes CUShort throw
    ''' before the Try, so that exception reaches the caller.
    ''' </summary>
    Friend Function GetTraceData(ByVal conn As DeviceConnection, ByVal InvokeId As String,
                                 ByRef traceData() As Byte, ByRef len As Integer, ByRef moreData As Boolean,
                                 ByRef endOfTrace As Boolean) As Boolean Implements IHITInvTraceChannel.GetTraceData
        Dim ln1 As UShort = CUShort(len)
        Dim rtv As Boolean = False
        Try
            ' Before the first StartTraceA or StartTraceB there is no buffer manager, so this
            ' reports nothing read and still returns True.
            If mInvTraceBuffManager Is Nothing Then
                len = 0
                moreData = False
            Else
                len = mInvTraceBuffManager.ReadTraceInfoOrPackBuff(traceData, ln1, endOfTrace)

                If mInvTraceBuffManager.GetCntTracePackBuff > 0 _
                    Or mInvTraceBuffManager.GetCntTraceInfoBuff >= mInvTraceBuffManager.SingleSampleDataSize Then
                    moreData = True
                End If
            End If

            rtv = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rtv = False
        End Try

        Return rtv
    End Function

    ''' <summary>
    ''' Hands over at most one complete pack; with none queued, traceData and len keep their
    ''' incoming values. moreData is set True while further packs wait.
    ''' </summary>
    Friend Function GetTracePackData(ByVal conn As DeviceConnection, ByVal InvokeId As String,
                                 ByRef traceData() As Byte, ByRef len As Integer, ByRef moreData As Boolean) As Boolean Implements IHITInvTraceChannel.GetTracePackData
        Dim rtv As Boolean = False
        Try
            If mInvTraceBuffManager Is Nothing Then
                len = 0
                moreData = False
            Else
                Dim tmpByteList As New List(Of Byte())
                If mInvTraceBuffManager.ReadTracePackBuff(tmpByteList, 1) > 0 Then
                    traceData = tmpByteList(0)
                    len = tmpByteList(0).Length
                End If

                If mInvTraceBuffManager.GetCntTracePackBuff > 0 Then
                    moreData = True
                End If
            End If

            rtv = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rtv = False
        End Try

        Return rtv
    End Function

    ''' <summary>
    ''' Starts a trace thread in read mode 0 after stopping any running one. unitSize must be
    ''' nonzero and no larger than buffSize, and traceMode 0, 1 or 2; otherwise, or when the old
    ''' thread does not stop, it returns False. dispMode is not checked here, but a value other than
    ''' 0 or 1 makes the new thread end at once.
    ''' </summary>
    Friend Function StartTraceA(ByVal conn As DeviceConnection, ByVal InvokeId As String,
                              ByVal unitSize As UInt16, ByVal buffSize As UInt16, ByVal packSize As UInt16,
                              ByVal traceMode As Byte, ByVal dispMode As Byte) As Boolean Implements IHITInvTraceChannel.StartTraceA

        Dim rtv As Boolean = False
        Try
            If unitSize <= 0 Or buffSize < unitSize Then
                rtv = False
                Exit Try
            End If

            If traceMode <> 0 And traceMode <> 1 And traceMode <> 2 Then
                rtv = False
                Exit Try
            End If

            If Not StopTrace(conn, InvokeId) Then
                rtv = False
                Exit Try
            End If

            mIHITInvTraceChannel_UnitSize = unitSize
            mIHITInvTraceChannel_BuffSize = buffSize
            mIHITInvTraceChannel_PackSize = packSize
            mIHITInvTraceChannel_TraceMode = traceMode
            mIHITInvTraceChannel_DispMode = dispMode
            mIHITInvTraceChannel_RetryCountMax = 5
            mInvTraceLastCtrlField = 0

            ' The buffer manager is built once with the first sizes; later starts update its sizes
            ' through the properties and clear both buffers, so data of an earlier trace is not
            ' read by this one.
            If mInvTraceBuffManager Is Nothing Then
                mInvTraceBuffManager = New InvTraceBuffManager(mIHITInvTraceChannel_BuffSize,
                                                               mIHITInvTraceChannel_UnitSize,
                                                               mIHITInvTraceChannel_PackSize)
            End If

            mInvTraceBuffManager.SingleSampleDataSize = mIHITInvTraceChannel_UnitSize
            mInvTraceBuffManager.DataBufferSize = mIHITInvTraceChannel_BuffSize
            mInvTraceBuffManager.PackDataSize = mIHITInvTraceChannel_PackSize

            mInvTraceBuffManager.ClearTraceInfoBuff()
            mInvTraceBuffManager.ClearTracePackBuff()

            mInvTraceTask = New SingleTaskEx("Category:Trace")

            ' The argument carries the connection and its TransResourceLock, which the thread
            ' takes before mCommResourceLock on each read pass.
            Dim argument = New InvTraceArguments(mInvTraceTask, conn, conn.TransResourceLock)
            argument.UnitSize = mIHITInvTraceChannel_UnitSize
            argument.BuffSize = mIHITInvTraceChannel_BuffSize
            argument.PackSize = mIHITInvTraceChannel_PackSize
            argument.TraceMode = mIHITInvTraceChannel_TraceMode
            argument.DispMode = mIHITInvTraceChannel_DispMode
            argument.ReadMode = 0
            argument.RetryCountMax = mIHITInvTraceChannel_RetryCountMax

            mInvTraceTask.StrategyDelegate = AddressOf InvTraceThreadFunc
            mInvTraceTask.Argument = argument

            ' The thread is started under a fresh GUID; the caller's InvokeId is not used for it.
            Dim g As System.Guid = System.Guid.NewGuid
            Dim traceInvokeId As String = g.ToString()

            mCommMainImpl.ThreadManager.Start(traceInvokeId, mInvTraceTask)

            rtv = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rtv = False
        End Try

        Return rtv
    End Function

    ''' <summary>
    ''' Same as StartTraceA except for read mode 1. Keep the two in step when changing either
    ''' one.
    ''' </summary>
    Friend Function StartTraceB(ByVal conn As DeviceConnection, ByVal InvokeId As String,
                               ByVal unitSize As UInt16, ByVal buffSize As UInt16, ByVal packSize As UInt16,
                               ByVal traceMode As Byte, ByVal dispMode As Byte) As Boolean Implements IHITInvTraceChannel.StartTraceB

        Dim rtv As Boolean = False
        Try
            If unitSize <= 0 Or buffSize < unitSize Then
                rtv = False
                Exit Try
            End If

            If traceMode <> 0 And traceMode <> 1 And traceMode <> 2 Then
                rtv = False
                Exit Try
            End If

            If Not StopTrace(conn, InvokeId) Then
                rtv = False
                Exit Try
            End If

            mIHITInvTraceChannel_UnitSize = unitSize
            mIHITInvTraceChannel_BuffSize = buffSize
            mIHITInvTraceChannel_PackSize = packSize
            mIHITInvTraceChannel_TraceMode = traceMode
            mIHITInvTraceChannel_DispMode = dispMode
            mIHITInvTraceChannel_RetryCountMax = 5
            mInvTraceLastCtrlField = 0

            If mInvTraceBuffManager Is Nothing Then
                mInvTraceBuffManager = New InvTraceBuffManager(mIHITInvTraceChannel_BuffSize,
                                                               mIHITInvTraceChannel_UnitSize,
                                                               mIHITInvTraceChannel_PackSize)
            End If

            mInvTraceBuffManager.SingleSampleDataSize = mIHITInvTraceChannel_UnitSize
            mInvTraceBuffManager.DataBufferSize = mIHITInvTraceChannel_BuffSize
            mInvTraceBuffManager.PackDataSize = mIHITInvTraceChannel_PackSize

            mInvTraceBuffManager.ClearTraceInfoBuff()
            mInvTraceBuffManager.ClearTracePackBuff()

            mInvTraceTask = New SingleTaskEx("Category:Trace")

            Dim argument = New InvTraceArguments(mInvTraceTask, conn, conn.TransResourceLock)
            argument.UnitSize = mIHITInvTraceChannel_UnitSize
            argument.BuffSize = mIHITInvTraceChannel_BuffSize
            argument.PackSize = mIHITInvTraceChannel_PackSize
            argument.TraceMode = mIHITInvTraceChannel_TraceMode
            argument.DispMode = mIHITInvTraceChannel_DispMode
            ' Read mode 1 changes the thread: its first pass sends vendor request 3 instead of 1,
            ' it asks for full 64-byte blocks without querying the buffered size, an empty read
            ' ends the trace with END_OF_TRACE set, and an abort sends vendor requests 2 and then
            ' 0.
            argument.ReadMode = 1
            argument.RetryCountMax = mIHITInvTraceChannel_RetryCountMax

            mInvTraceTask.StrategyDelegate = AddressOf InvTraceThreadFunc
            mInvTraceTask.Argument = argument

            Dim g As System.Guid = System.Guid.NewGuid
            Dim traceInvokeId As String = g.ToString()

            mCommMainImpl.ThreadManager.Start(traceInvokeId, mInvTraceTask)

            rtv = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rtv = False
        End Try

        Return rtv
    End Function

    Friend Function StopTrace(ByVal conn As DeviceConnection, ByVal InvokeId As String) As Boolean Implements IHITInvTraceChannel.StopTrace
        Dim rtv As Boolean = False
        Try
            ' With no trace task there is nothing to stop, and the call succeeds.
            If mInvTraceTask Is Nothing Then
                rtv = True
                Exit Try
            End If

            ' Aborting is cooperative. The thread sees the request at its next poll and
            ' signals ExtStStopEvent from its Finally. If that takes longer than 3 seconds,
            ' mInvTraceTask stays set and this returns False, so StartTraceA and StartTraceB
            ' refuse to start.
            mInvTraceTask.AbortRequest()
            If Not mInvTraceTask.ExtStStopEvent.WaitOne(3000) Then
                rtv = False
                Exit Try
            End If

            mInvTraceTask = Nothing
            rtv = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rtv = False
        End Try

        Return rtv
    End Function

    ''' <summary>
    ''' Reports the trace state, the readable byte count, the queued pack count and the control
    ''' field. Before the first trace start there is no buffer manager, so the size lookup throws
    ''' and the Catch returns False.
    ''' </summary>
    Friend Function ReadTraceState(ByVal conn As DeviceConnection, ByVal InvokeId As String,
                                   ByRef state As UInt16, ByRef readableTraceSize As Integer,
                                   ByRef readablePackCount As Integer, ByRef controlField As Byte) As Boolean Implements IHITInvTraceChannel.ReadTraceState
        Dim rtv As Boolean = False
        Try
            If mInvTraceTask Is Nothing Then
                state = cInvTraceStateEnd
            Else
                state = mInvTraceTask.TaskState
            End If

            Dim readableSize As Long = 0
            readablePackCount = mInvTraceBuffManager.GetCntTracePackBuff
            readableSize = mInvTraceBuffManager.GetCntTraceInfoBuff
            ' Buffered bytes are rounded down to whole samples: 20 bytes with 6-byte samples give
            ' 18.
            readableSize = (readableSize \ mInvTraceBuffManager.SingleSampleDataSize) * mInvTraceBuffManager.SingleSampleDataSize

            ' Queued packs are readable too, so their bytes are added to the buffered samples.
            readableSize = readableSize + CLng(readablePackCount) * mInvTraceBuffManager.PackDataSize

            ' The size is capped at 65535 rounded down to whole samples, giving 65532 for 6-byte
            ' samples.
            If readableSize > 65535 Then
                readableTraceSize = (65535 \ mInvTraceBuffManager.SingleSampleDataSize) * mInvTraceBuffManager.SingleSampleDataSize
            Else
                readableTraceSize = CType(readableSize, Integer)
            End If

            controlField = mInvTraceLastCtrlField

            rtv = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rtv = False
        End Try

        Return rtv
    End Function

    ''' <summary>
    ''' Trace thread. It validates its arguments, then loops every 200 ms through a state machine:
    ''' Init finds the USB handle, Recv reads data into the buffer manager, End stops. It stops on
    ''' an abort request, a bad argument, a failed request, a finished pack in trace mode 0 or an
    ''' empty read in read mode 1, and its Finally marks the task End and signals ExtStStopEvent,
    ''' which StopTrace waits for.
    ''' </summary>
    Friend Sub InvTraceThreadFunc(ByVal invokeId As String, ByVal args As Object)
        Dim abortFlag As Boolean

        abortFlag = False
        Dim slaveAddress As String = String.Empty
        ' One 64-byte buffer is reused for every read.
        Dim receivedData(63) As Byte
        ' Bytes already received of the current pack; kept across passes so one pack can span
        ' several reads.
        Dim offsetLen As Integer = 0
        ' True until read mode 1 has sent its first start request, vendor request 3.
        Dim resetFlag As Boolean = True

        ' Arguments are checked again here; a bad value sets abortFlag, so the loop never runs and
        ' the Finally ends the task.
        Dim traceArgs As InvTraceArguments = TryCast(args, InvTraceArguments)
        If traceArgs Is Nothing Then
            abortFlag = True
        Else
            If traceArgs.UnitSize <= 0 Then
                abortFlag = True
            ElseIf traceArgs.BuffSize < traceArgs.UnitSize Then
                abortFlag = True
            ElseIf traceArgs.TraceMode <> 0 And traceArgs.TraceMode <> 1 And traceArgs.TraceMode <> 2 Then
                abortFlag = True
            ElseIf traceArgs.DispMode <> 0 And traceArgs.DispMode <> 1 Then
                abortFlag = True
            ElseIf traceArgs.ReadMode <> 0 And traceArgs.ReadMode <> 1 Then
                abortFlag = True
            End If
        End If

        traceArgs.TaskObj.SetTaskState(cInvTraceStateInit)

        Dim usbHandle As IntPtr = IntPtr.Zero

        Try
            While Not abortFlag
                Dim ts As TimeSpan = TimeSpan.Zero

                ' A zero wait polls the abort request without blocking.
                If traceArgs.TaskObj.AbortRequestEvent.WaitOne(ts) Then
                    abortFlag = True

                    ' In read mode 1 an abort marks the end of trace, sends vendor request 2 and
                    ' then 0 with 5 ms pauses, and resets the buffer manager's read count.
                    If traceArgs.ReadMode = 1 Then
                        mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField Or CTRLFIELD_END_OF_TRACE)

                        If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 2) Then
                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                            UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                            abortFlag = True
                        End If
                        Thread.Sleep(5)

                        If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0) Then
                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                            abortFlag = True
                        End If
                        Thread.Sleep(5)

                        Me.mInvTraceBuffManager.ClearReadDataCount()

                    End If

                    Exit While
                End If

                ' Each pass of the loop is paced at 200 ms.
                Thread.Sleep(200)


                ' USB-stat read request.
                Select Case traceArgs.TaskObj.TaskState

                    ' Init derives the vid/pid/did key from the connection's SlaveAddress, moves
                    ' to Recv and picks up the handle if it is open; an address without four parts
                    ' ends the thread.
                    Case cInvTraceStateInit
                        offsetLen = 0
                        Dim ad() As String = traceArgs.Conn.SlaveAddress.Split(New Char() {"/"c})

                        If ad.Length <> 4 Then
                            abortFlag = True
                        Else
                            slaveAddress = ad(0) & "/" & ad(1) & "/" & ad(2)
                            traceArgs.TaskObj.SetTaskState(cInvTraceStateRecv)
                        End If

                        If mUsbHandleList.ContainsKey(slaveAddress) Then
                            usbHandle = mUsbHandleList.Item(slaveAddress)
                        End If


                    ' USB-data read.
                    Case cInvTraceStateRecv
                        ' One Recv pass: take both locks, start the device sending, read up to
                        ' five blocks into the buffer manager, send vendor request 0, then release
                        ' the locks. In read mode 0 the rest of the data is drained afterwards
                        ' without the locks. Without an open handle for the key the thread ends.
                        Dim resRecvAcquired As Boolean = False
                        Dim resCommAcquired As Boolean = False
                        Dim cntRead As UInteger = 0

                        Try
                            If mUsbHandleList.ContainsKey(slaveAddress) Then
                                Dim cntTrans As Integer = 0

                                ' Locks are taken in this order: first the connection's
                                ' TransResourceLock, then mCommResourceLock. The Finally
                                ' releases each one only if this pass acquired it. Keep this
                                ' order anywhere else both are held, or two sides can wait on
                                ' each other until their 3-second timeouts.
                                resRecvAcquired = traceArgs.TransResourceLock.WaitOne(3000, False)
                                If Not resRecvAcquired Then
                                    Exit Try
                                End If

                                resCommAcquired = mCommResourceLock.WaitOne(3000, False)
                                If Not resCommAcquired Then
                                    Exit Try
                                End If

                                ' Read mode 0 clears the input buffer, starts bulk transfer and
                                ' sends vendor request 1 on every pass; a failure to clear the
                                ' buffer ends the whole thread, while the other failures only skip
                                ' this pass.
                                If traceArgs.ReadMode = 0 Then
                                    If Not UnsafeNativeMethods.UsbClearBuffer(usbHandle) Then
                                        UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                        abortFlag = True
                                        Exit Sub
                                    End If

                                    If Not UnsafeNativeMethods.UsbBulkStart(usbHandle) Then
                                        UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                        Exit Try
                                    End If

                                    If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 1) Then
                                        UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                        Exit Try
                                    End If

                                    Thread.Sleep(5)

                                ElseIf traceArgs.ReadMode = 1 Then
                                    If resetFlag Then
                                        If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 3) Then
                                            UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                            Exit Try
                                        End If
                                        resetFlag = False
                                        Thread.Sleep(5)
                                    Else
                                        If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 1) Then
                                            UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                            Exit Try
                                        End If
                                        Thread.Sleep(5)
                                    End If

                                End If


                                ' At most five reads per pass; an empty read ends the loop early.
                                Dim retry As Integer = 5

                                Do
                                    cntTrans = 0
                                    Dim lnRecv As Integer = 0

                                    ' Read mode 0 asks only for what the driver reports buffered,
                                    ' at most 64 bytes; read mode 1 always asks for 64.
                                    If traceArgs.ReadMode = 0 Then
                                        cntRead = UnsafeNativeMethods.UsbReceivedSize(usbHandle)

                                        If cntRead > 0 Then
                                            lnRecv = receivedData.Length
                                            If cntRead < receivedData.Length Then
                                                lnRecv = CType(cntRead, Integer)
                                            End If
                                        End If
                                    ElseIf traceArgs.ReadMode = 1 Then
                                        lnRecv = receivedData.Length
                                    End If

                                    cntTrans = UnsafeNativeMethods.UsbReceive(usbHandle, receivedData, lnRecv, 200)

                                    ' Nothing arrived within 200 ms. In read mode 0 the pass just
                                    ' moves on; in read mode 1 this is the normal end of the
                                    ' trace.
                                    If cntTrans = 0 Then
                                        retry = 0

                                        If traceArgs.ReadMode = 1 Then
                                            mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField Or CTRLFIELD_END_OF_TRACE)
                                            If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 2) Then
                                                SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                            End If

                                            Thread.Sleep(5)
                                            ' 正常終了
                                            abortFlag = True
                                        End If

                                        Exit Do
                                    End If

                                    mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField And Not (CTRLFIELD_END_WAIT_TRIGGER))

                                    ' In trace modes 0 and 1 a read is cut at the pack boundary:
                                    ' with PackSize 100, 90 bytes already held and 64 received,
                                    ' only 10 are kept and offsetLen returns to 0. Trace mode 2
                                    ' keeps the whole read, so offsetLen reaches 154 and drops to
                                    ' 54, carried into the next pack.
                                    Dim lnGet As Integer = 0
                                    If traceArgs.TraceMode = 2 Then
                                        lnGet = cntTrans

                                    ElseIf offsetLen + cntTrans > PackSize Then
                                        lnGet = PackSize - offsetLen

                                    Else
                                        lnGet = cntTrans
                                    End If

                                    offsetLen += lnGet

                                    Dim packEnd As Boolean = False
                                    ' Reaching PackSize closes a pack: the END_OF_TRACE bit is set
                                    ' and the buffer manager is told through packEnd.
                                    If offsetLen >= PackSize Then
                                        packEnd = True

                                        mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField Or CTRLFIELD_END_OF_TRACE)

                                        offsetLen -= PackSize
                                    End If

                                    ' A refusal by the buffer manager ends the thread after this
                                    ' pass.
                                    If Not Me.mInvTraceBuffManager.RegTraceInfo(receivedData, 0, lnGet, packEnd) Then
                                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() trace data management error.")
                                        abortFlag = True
                                    End If

                                    ' After each completed pack vendor request 2 is sent; trace
                                    ' mode 0 stops after the first pack.
                                    If packEnd Then
                                        If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 2) Then
                                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                            abortFlag = True
                                        End If

                                        Thread.Sleep(5)
                                        Thread.Sleep(5)

                                        If traceArgs.TraceMode = 0 Then
                                            abortFlag = True
                                        End If
                                    End If

                                    retry -= 1
                                Loop While retry > 0

                                ' USB-bulk out-pipeにVendor request発行を通知
                                If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0) Then
                                    SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                    abortFlag = True
                                End If
                                ' After the reads vendor request 0 is sent whatever happened
                                ' above; if it fails the thread ends.
                                Thread.Sleep(5)

                            Else
                                abortFlag = True
                                Exit Try
                            End If

                        Catch ex As Exception
                            ' Exceptions during a pass are logged and the thread goes on with the
                            ' next pass.
                            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                        Finally
                            ' USB-stat set fin.
                            If traceArgs.ReadMode = 0 Then
                                ' Cleanup for every pass: read mode 0 clears the input buffer,
                                ' vendor request 0 is sent while the handle is still listed, and
                                ' each lock is released only if this pass took it.
                                If Not UnsafeNativeMethods.UsbClearBuffer(usbHandle) Then
                                    UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                                End If
                            End If

                            If mUsbHandleList.ContainsKey(slaveAddress) Then
                                UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                            End If

                            Thread.Sleep(5)

                            If resCommAcquired Then
                                mCommResourceLock.Set()
                            End If

                            If resRecvAcquired Then
                                traceArgs.TransResourceLock.Set()
                            End If
                        End Try


                        ' Read mode 0 then drains data that arrives after the requests, without
                        ' holding the locks: wait 50 ms, then read in 10 ms steps while the driver
                        ' reports data, cutting at pack boundaries as above.
                        If traceArgs.ReadMode = 0 Then
                            Thread.Sleep(50)

                            ' wait to receive data
                            Do
                                Thread.Sleep(10)
                                cntRead = UnsafeNativeMethods.UsbReceivedSize(usbHandle)

                                If cntRead > 0 Then
                                    Dim lnRecv As Integer = receivedData.Length
                                    Dim retSize As UInteger
                                    retSize = UnsafeNativeMethods.UsbReceive(usbHandle, receivedData, lnRecv, 200)

                                    If retSize = 0 Then
                                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() last trace data management timeout error.")
                                        Exit Do
                                    End If

                                    mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField And Not (CTRLFIELD_END_WAIT_TRIGGER))

                                    If traceArgs.TraceMode = 2 Then
                                        lnRecv = CInt(retSize)
                                    ElseIf offsetLen + retSize > PackSize Then
                                        lnRecv = PackSize - offsetLen
                                    Else
                                        lnRecv = CInt(retSize)
                                    End If

                                    offsetLen += lnRecv

                                    Dim packEnd As Boolean = False
                                    If offsetLen >= PackSize Then
                                        packEnd = True

                                        mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField Or CTRLFIELD_END_OF_TRACE)

                                        offsetLen -= PackSize
                                    End If

                                    If Not Me.mInvTraceBuffManager.RegTraceInfo(receivedData, 0, lnRecv, packEnd) Then
                                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() last trace data management error.")
                                        abortFlag = True
                                        Exit Do
                                    End If

                                    If packEnd Then
                                        If Not UnsafeNativeMethods.UsbVendorRequest(usbHandle, 2) Then
                                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ChannelUsbImpl::InvTraceThreadFunc() USB vender-request error.")
                                            abortFlag = True
                                        End If
                                        Thread.Sleep(5)

                                        If traceArgs.TraceMode = 0 Then
                                            abortFlag = True
                                            Exit Do
                                        End If
                                    End If

                                Else
                                    ' No data after the wait sets END_WAIT_TRIGGER, which stays
                                    ' set until data arrives.
                                    mInvTraceLastCtrlField = CByte(mInvTraceLastCtrlField Or CTRLFIELD_END_WAIT_TRIGGER)
                                End If

                            Loop While UnsafeNativeMethods.UsbReceivedSize(usbHandle) > 0

                            ' Bulk transfer is stopped at the end of each read mode 0 pass; on
                            ' failure vendor request 0 is sent.
                            If Not UnsafeNativeMethods.UsbBulkStop(usbHandle) Then
                                UnsafeNativeMethods.UsbVendorRequest(usbHandle, 0)
                            End If
                        End If

                    ' USB-sent OK.
                    Case cInvTraceStateEnd
                        ' End, like any unknown state, stops the loop.
                        abortFlag = True

                    Case Else
                        'Unsupport service default
                        abortFlag = True
                End Select
            End While
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        Finally
            ' Marks the task End and signals ExtStStopEvent on every exit with a task, so
            ' StopTrace's wait returns.
            If Not (traceArgs Is Nothing) AndAlso Not (traceArgs.TaskObj Is Nothing) AndAlso Not (traceArgs.TaskObj.ExtStStopEvent Is Nothing) Then
                traceArgs.TaskObj.SetTaskState(cInvTraceStateEnd)
                traceArgs.TaskObj.ExtStStopEvent.Set()
            End If
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Probes one USB device for a Modbus slave that answers the table's identification registers,
    ''' then matches the values read against the table's device patterns. It returns the matched
    ''' scan device with ResultUsbId and ResultModbusAddress set, or Nothing when the device is
    ''' already in use, nothing matches, or the match lacks manufacturer or device type ids. A stop
    ''' request throws OperationCanceledException.
    ''' </summary>
    Private Function CheckDeviceModel(ByVal devid As String, ByVal checkedUsb As UsbIdTranslationTable_UsbDevice) As UsbIdTranslationTable_ScanDevice

        Dim foundAddress As Integer
        Dim retDevice As UsbIdTranslationTable_ScanDevice = Nothing
        Dim cDtmEvents As IDtmEvents = mCommMainImpl.FdtContainer
        Dim d() As String = devid.Split("\"c, "&"c)
        Dim vid_int As Integer = Int32.Parse(d(1).Substring(4), NumberStyles.HexNumber)
        Dim pid_int As Integer = Int32.Parse(d(2).Substring(4), NumberStyles.HexNumber)
        Dim did_int As Integer = 1
        ' The instance id is tried as the first address when it is a decimal number; otherwise, or
        ' when the DeviceID does not split into exactly four parts, 1 is used.
        If (d.Length <> 4) Or Not Int32.TryParse(d(3), NumberStyles.Integer, CultureInfo.InvariantCulture, did_int) Then
            did_int = 1
        End If
        ' The probe address uses decimal vid and pid and the did padded to 12 digits, such as
        ' 16/32/000000000001.
        Dim slaveAddress As String = vid_int.ToString & "/" & pid_int.ToString & "/" & String.Format("{0:D12}", did_int)
        ' A temporary connection with the scan probe's system tag, which Connect and Disconnect
        ' treat as the owner of its handle.
        Dim conn As New DeviceConnection(Me, Me)
        conn.DeviceSystemTag = "00000000-0000-0000-0000-000000000000"
        ' A device already used by an online connection is not probed and yields Nothing.
        For Each c As DeviceConnection In mOnlineDtmList.Values
            Dim cArr As String() = c.SlaveAddress.Split(New Char() {CChar("/")})
            Dim onlineUsbId As String = cArr(0) & "/" & cArr(1) & "/" & cArr(2)
            If onlineUsbId = slaveAddress Then Return Nothing
        Next
        ' The instance id number is tried first, then 1 to 254 without it: did 5 gives 5, 1, 2, 3,
        ' 4, 6 and so on up to 254.
        Dim addresses As IList(Of String) = New List(Of String)
        addresses.Add(CStr(did_int))
        For i As Integer = 1 To 254
            If i <> did_int Then addresses.Add(CStr(i))
        Next

        ' Progress advances by one per address tried; whatever the number tried, the count ends at
        ' this start value plus 254.
        Dim currentCount As Integer = mNowScanningCount
        Dim response() As String = Nothing
        For Each uAddr As Integer In addresses
            If mScanStop Then
                Throw New System.OperationCanceledException("Scan is aborted.")
            End If
            mNowScanningCount += 1
            cDtmEvents.OnProgress(mCommMainImpl.SystemTag, "Scanning device on USB, address = " + uAddr.ToString, CShort(mNowScanningCount * 100 / mTotalScanningCount), True)
            conn.FdtCommunicationEvents = Nothing
            conn.SlaveAddress = slaveAddress & "/" & uAddr.ToString()
            conn.MessageHeaderByte = Nothing
            ' The table's USB header, two hex digits per byte, is set on each probe the same way
            ' ConnectRequest does it.
            If Not (String.IsNullOrEmpty(checkedUsb.UsbHeader)) Then
                Dim usbHeaderByteSize As Integer = checkedUsb.UsbHeader.Length \ 2
                Dim usbHeaderByte(usbHeaderByteSize - 1) As Byte
                usbHeaderByte.Initialize()
                For index As Integer = 0 To usbHeaderByteSize - 1
                    usbHeaderByte(index) = Convert.ToByte(checkedUsb.UsbHeader.Substring(index * 2, 2), 16)
                Next
                conn.MessageHeaderByte = usbHeaderByte
            End If
            Dim reqList As New List(Of PduData)
            For index As Integer = 0 To checkedUsb.IdRegisters.Items.Length - 1
                Dim PduReq As New PduData
                ' Each identification register becomes a read of holding registers; the table
                ' gives the one-based address in hex and the count in decimal.
                Dim startAddressInt As UInt16 = UInt16.Parse(checkedUsb.IdRegisters.Items(index).Address, NumberStyles.HexNumber) - 1
                PduReq += FUNCCODE_READ_HOLDING_REGISTERS
                PduReq += startAddressInt
                PduReq += UInt16.Parse(checkedUsb.IdRegisters.Items(index).Count)
                PduReq.objectCount = UInt16.Parse(checkedUsb.IdRegisters.Items(index).Count)
                reqList.Add(PduReq)
            Next

            ' TransactionForScan runs all reads on this address and returns one reply frame per
            ' request.
            response = conn.TransactionForScan(Guid.NewGuid.ToString, reqList.ToArray)
            If Not IsNothing(response) Then
                Dim ret As Boolean = True
                ' An address answers when at least one reply is not a CommunicationError frame;
                ' the loop then stops with foundAddress set.
                For index As Integer = 0 To response.Length - 1
                    ret = ret And response(index).Contains("CommunicationError")
                Next
                If ret = False Then
                    'OK! Next item
                    foundAddress = uAddr
                    Exit For
                End If
            End If
        Next
        ' The replies of the last address tried are parsed: registerValues gives Count * 4 hex
        ' digits per register, and a reply without it gives ----.
        If Not IsNothing(response) Then
            'Check model number.
            Dim st_param As String = " registerValues="""
            Dim dcIdKV As New Dictionary(Of String, String)
            For index As Integer = 0 To response.Length - 1
                Dim kv As String
                Dim i As Integer = response(index).IndexOf(st_param)
                If i = -1 Then
                    dcIdKV.Add(checkedUsb.IdRegisters.Items(index).Id, "----")
                Else
                    kv = response(index).Substring(i + st_param.Length, CInt(checkedUsb.IdRegisters.Items(index).Count * 4))
                    dcIdKV.Add(checkedUsb.IdRegisters.Items(index).Id, kv)
                End If
            Next
            Dim ret As Boolean
            ' A scan device entry matches when every character of each item's pattern is * or
            ' equals the value read at that position, so 12** matches 1234 but not 1334. The first
            ' matching entry decides the result.
            For index2 As Integer = 0 To checkedUsb.ScanDevices.Length - 1
                ret = True
                ' A copy is filled in so the table's own entry stays unchanged; each item's value
                ' becomes the value read.
                Dim scandev As UsbIdTranslationTable_ScanDevice = checkedUsb.ScanDevices(index2).Clone
                For index3 As Integer = 0 To checkedUsb.ScanDevices(index2).Items.Length - 1
                    For index4 As Integer = 0 To checkedUsb.ScanDevices(index2).Items(index3).Value.Length - 1
                        If checkedUsb.ScanDevices(index2).Items(index3).Value.Substring(index4, 1) <> "*" _
                            AndAlso checkedUsb.ScanDevices(index2).Items(index3).Value.Substring(index4, 1) <> _
                            dcIdKV(checkedUsb.ScanDevices(index2).Items(index3).Idref).Substring(index4, 1) Then
                            ret = False
                            Exit For
                        End If
                        scandev.Items(index3).Value = dcIdKV(checkedUsb.ScanDevices(index2).Items(index3).Idref)
                    Next
                    If ret = False Then
                        Exit For
                    End If
                Next
                If ret Then
                    'device match! 
                    If Not String.IsNullOrEmpty(checkedUsb.ScanDevices(index2).Caution) Then
                        ' A matched entry with a caution resource name shows that localized text
                        ' in a message box, which holds the scan until it is closed.
                        Dim cltr As CultureInfo = My.Application.UICulture
                        Dim m_str As String
                        m_str = My.Resources.ResourceManager.GetString(checkedUsb.ScanDevices(index2).Caution, cltr)

                        MessageBox.Show(m_str, checkedUsb.ScanDevices(index2).Name, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    End If
                    ' An entry without a manufacturer or device type id ends the search with
                    ' Nothing.
                    If String.IsNullOrEmpty(checkedUsb.ScanDevices(index2).ManufactureId) OrElse String.IsNullOrEmpty(checkedUsb.ScanDevices(index2).DeviceTypeId) Then
                        Exit For
                    End If

                    ' ResultUsbId is the raw instance id part of the DeviceID.
                    scandev.ResultUsbId = d(3)

                    scandev.ResultModbusAddress = foundAddress
                    retDevice = scandev

                    Exit For

                End If
            Next


        End If
        ' The progress count is set to the start value plus 254 whether or not the device matched
        ' early.
        mNowScanningCount = currentCount + 254
        Return retDevice


    End Function

End Class
