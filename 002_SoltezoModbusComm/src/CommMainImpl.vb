#Region " Imports "

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml

Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Globalization
Imports Hitachi.DeviceSchema
Imports Hitachi.FdtChannelCollection
Imports System.Runtime.Serialization.Formatters.Binary
Imports Jigfdt.Fdt100
Imports System.Configuration.Install
Imports System.Collections.Generic
Imports System.IO.Ports
Imports System.Management

#End Region

''' <summary>
''' The COM-visible device object the FDT host creates. ComClass publishes it under the three GUID
''' constants below, and every host call into it lands in one of the interface implementations that
''' follow. It holds the device type, the protocol list, the parameter object, the function object
''' and one channel object per protocol, and the persistence methods save and restore those.
''' </summary>
<ComClass(CommMainImpl.ClassId, CommMainImpl.InterfaceId, CommMainImpl.EventsId)> _
Public Class CommMainImpl
    Implements Jigfdt.Fdt100.IDtm
    Implements Jigfdt.Fdt100.IDtmActiveXInformation
    Implements Jigfdt.Fdt100.IDtmChannel
    Implements Jigfdt.Fdt100.IDtmDocumentation
    Implements Jigfdt.Fdt100.IDtmDiagnosis
    Implements Jigfdt.Fdt100.IDtmInformation
    Implements Jigfdt.Fdt100.IDtmOnlineDiagnosis
    Implements Jigfdt.Fdt100.IDtmParameter
    Implements Jigfdt.Fdt100.IDtmSingleInstanceDataAccess
    Implements Jigfdt.Fdt100.IFdtEvents
    Implements Jigfdt.Fdt100.IDtmApplication
    Implements Jigfdt.COMInterop.UCOMIPersistStreamInit

    ''' <summary>
    ''' Class, interface and events GUIDs for the ComClass attribute; GetClassID reports the type's
    ''' GUID, which the attribute is expected to make match ClassId.
    ''' </summary>
    Public Const ClassId As String = "5460d02e-952f-49b5-96b1-6a2997961452"
    Public Const InterfaceId As String = "96F5E1AD-A415-416b-B200-21745BCA8CD2"
    Public Const EventsId As String = "78F3BDCF-752C-4215-A014-CBC57A372CB3"

    ''' <summary>
    ''' Dirty flag read by IsDirty. Save clears it when the host passes fClearDirty; it is public,
    ''' so other code can set it.
    ''' </summary>
    Public mbRequiresSave As Boolean
    Private mSchemaPath As String
    Private mIFdtContainer As IFdtContainer
    Private mSystemTag As String
    Private mDeviceName As String
    ''' <summary>
    ''' Bus-category identifiers from the device type, compared against the three Modbus UUIDs below
    ''' to choose which channel objects to build.
    ''' </summary>
    Private mProtocolList As IList(Of String) = New List(Of String)
    Private mDeviceType As Hitachi.DeviceSchema.Fdt_DtmDeviceType
    Private mParameter As DtmParameter
    Private mFunction As DtmFunction

    ''' <summary>
    ''' Built in the constructor with a back-reference to this object, so it exists before any
    ''' interface call arrives.
    ''' </summary>
    Private mThreadManager As AsyncronousProcessManager
    Private mEventQueue As IDictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Set True by SetCommunication after a channel opens, and False by
    ''' PrepareToReleaseCommunication once every channel has closed.
    ''' </summary>
    Private mChannelOpenStatus As Boolean = False
    ''' <summary>
    ''' Written into the statusFlag attribute by GetDeviceStatus. Environment and
    ''' ReleaseCommunication reset it to "ok"; the DeviceStatus property lets other code change it.
    ''' </summary>
    Private mDeviceStatus As String = "ok"
    Private mChannelList As ChannelCollection = New ChannelCollection()
    ''' <summary>
    ''' System tags of DTMs reported locked through OnLockDataSet; OnUnlockDataSet takes them out
    ''' again.
    ''' </summary>
    Private mParamLockDtmList As IList(Of String) = New List(Of String)

    ''' <summary>
    ''' Protocol UUIDs matched in Load and InitNew1; any other string in the protocol list is only
    ''' logged as a warning.
    ''' </summary>
    Friend Shared ModbusUSBUuid As String = "5b5d1cb2-a05e-4d7c-9726-dc47a9567ac2"
    Friend Shared ModbusSLUuid As String = "59629a40-285f-11db-a98b-0800200c9a66"
    Friend Shared ModbusTCPUuid As String = "59629a41-285f-11db-a98b-0800200c9a66"
    Friend Shared ModbusUSBName As String = "Modbus-RTU over USB"
    Friend Shared ModbusSLName As String = "Modbus-RTU over Serial Line"
    ''' <summary>
    ''' Shared and mutable, so one value serves every instance. Load or InitNew1 overwrite it with
    ''' the first bus-category name in the device type, and it stays empty until one of them runs.
    ''' </summary>
    Friend Shared ModbusTCPName As String = ""
    Friend Shared ChannelUSBName As String = "CH.USB"
    Friend Shared ChannelSLName As String = "CH.SL"
    Friend Shared ChannelTCPName As String = "CH.TCP"

    Friend ReadOnly Property SchemaPath() As String
        Get
            Return mSchemaPath
        End Get
    End Property

    Friend ReadOnly Property SystemTag() As String
        Get
            Return mSystemTag
        End Get
    End Property

    Friend ReadOnly Property FdtContainer() As Jigfdt.Fdt100.IFdtContainer
        Get
            Return mIFdtContainer
        End Get
    End Property

    Friend ReadOnly Property DeviceName() As String
        Get
            Return mDeviceName
        End Get
    End Property

    Friend ReadOnly Property ProtocolList() As IList(Of String)
        Get
            Return mProtocolList
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of the online flag that SetCommunication and PrepareToReleaseCommunication
    ''' maintain.
    ''' </summary>
    Friend ReadOnly Property ChannelOpenStatus() As Boolean
        Get
            Return mChannelOpenStatus
        End Get
    End Property

    Friend Property DeviceStatus() As String
        Get
            Return mDeviceStatus
        End Get
        Set(ByVal value As String)
            mDeviceStatus = value
        End Set
    End Property

    Friend ReadOnly Property Parameter() As DtmParameter
        Get
            Return mParameter
        End Get
    End Property

    Friend ReadOnly Property FunctionInfo() As DtmFunction
        Get
            Return mFunction
        End Get
    End Property

    Friend ReadOnly Property ThreadManager() As AsyncronousProcessManager
        Get
            Return mThreadManager
        End Get
    End Property

    Friend ReadOnly Property ChannelList() As Hitachi.FdtChannelCollection.ChannelCollection
        Get
            Return mChannelList
        End Get
    End Property

    ''' <summary>
    ''' The thread manager gets its reference to this object here, before Environment or Load runs.
    ''' </summary>
    Public Sub New()
        mThreadManager = New AsyncronousProcessManager(Me)
    End Sub

#Region " Handler for Dialog closed "

    ''' <summary>
    ''' Each delegate is stored once, so AddHandler in Environment and RemoveHandler in
    ''' PrepareToRelease use the same instances. Each pair connects one dialog class's shared
    ''' closing events to this object's two handlers.
    ''' </summary>
    Private SLPClosingHandler As SerialParamSetting.ActiveXControlClosingDelegate = AddressOf ActiveXControlClosing
    Private SLPClosedHandler As SerialParamSetting.ApplicationClosedDelegate = AddressOf ApplicationClosed
    Private SAClosingHandler As SlaveAddressSetting.ActiveXControlClosingDelegate = AddressOf ActiveXControlClosing
    Private SAClosedHandler As SlaveAddressSetting.ApplicationClosedDelegate = AddressOf ApplicationClosed
    Private TCPPClosingHandler As TcpParamSetting.ActiveXControlClosingDelegate = AddressOf ActiveXControlClosing
    Private TCPPClosedHandler As TcpParamSetting.ApplicationClosedDelegate = AddressOf ApplicationClosed

    ''' <summary>
    ''' The dialog events are shared by every instance, so each instance acts only when the event's
    ''' IDtmPtr is itself. It then asks the container to close the ActiveX control for that invoke
    ''' ID. The container must implement IFdtActiveX, or the cast throws.
    ''' </summary>
    Friend Sub ActiveXControlClosing(ByVal args As ApplicationEventArgs)
        If Me.Equals(args.IDtmPtr) = True Then
            CType(mIFdtContainer, Jigfdt.Fdt100.IFdtActiveX).CloseActiveXControlRequest(args.InvokeId)
        End If
    End Sub

    ''' <summary>
    ''' Same IDtmPtr filter as above. It passes the closed application's invoke ID to the
    ''' container's IDtmEvents.OnApplicationClosed, so the container must implement that interface.
    ''' </summary>
    Friend Sub ApplicationClosed(ByVal args As ApplicationEventArgs)
        If Me.Equals(args.IDtmPtr) = True Then
            CType(mIFdtContainer, Jigfdt.Fdt100.IDtmEvents).OnApplicationClosed(args.InvokeId)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns the GUID of the runtime type, so the host can tie the stream to this class.
    ''' </summary>
    Public Sub GetClassID(ByRef pClassID As System.Guid) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.GetClassID
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::GetClassID")
        pClassID = Me.GetType().GUID
    End Sub

    ''' <summary>
    ''' Same result as GetClassID but implements no interface member; its trace text tells the two
    ''' calls apart.
    ''' </summary>
    Public Sub GetClassID1(ByRef pClassID As System.Guid)
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::GetClassID1")
        pClassID = Me.GetType().GUID
    End Sub

    ''' <summary>
    ''' Reports a fixed upper bound, not the real serialized size.
    ''' </summary>
    Public Sub GetSizeMax(ByRef pcbSize As Long) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.GetSizeMax
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::GetSizeMax")
        ' 2 raised to 20 gives 1,048,576 bytes, converted from Double to Long by the assignment.
        pcbSize = 2 ^ 20 ' 1Mbyte
    End Sub

    Public Sub InitNew() Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.InitNew
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::InitNew")
    End Sub

    ''' <summary>
    ''' COM's IPersistStreamInit convention: S_OK (0) means there are unsaved changes and S_FALSE
    ''' (1) means there are none.
    ''' </summary>
    Public Function IsDirty() As Integer Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.IsDirty
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::IsDirty")
        If mbRequiresSave = True Then
            Return 0 ' S_OK
        Else
            Return 1 ' S_FALSE
        End If
    End Function

    ''' <summary>
    ''' Restores state written by Save. A null stream does nothing. Otherwise it rebuilds the
    ''' hashtable, restores the fields by key, recreates channels from the protocol list,
    ''' initializes the function object and rebuilds the device-type text. Entries for
    ''' mProtocolList, mParameter and mFunction must be present, since they are dereferenced later.
    ''' </summary>
    Public Sub Load(ByVal pStm As System.Runtime.InteropServices.UCOMIStream) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.Load
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::Load")
        If pStm Is Nothing Then
            Return
        End If

        Dim szBuffer As Integer
        Dim buffer() As Byte
        Dim pcbRead As IntPtr
        Dim pstat As New System.Runtime.InteropServices.STATSTG()
        Dim grfStatFlag As Integer

        Dim AssemblyVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim SavedAssemblyVersion As String = ""

        grfStatFlag = 0 'STATFLAG_DEFAULT = 0
        ' Stat with flag 0 (STATFLAG_DEFAULT) fills cbSize, the stream's byte length, which sets
        ' the read size.
        pStm.Stat(pstat, grfStatFlag)
        ' cbSize is a Long; CType raises OverflowException for any size above Integer.MaxValue.
        szBuffer = CType(pstat.cbSize, Integer)
        ' A VB array bound is the upper index, so the buffer holds szBuffer + 1 bytes; only the
        ' first szBuffer are used.
        ReDim buffer(szBuffer)
        pStm.Read(buffer, szBuffer, pcbRead)
        Dim ms As System.IO.Stream = New System.IO.MemoryStream
        Try
            ms.Write(buffer, 0, szBuffer)
            ' Write leaves the position at the end; rewinding lets Deserialize read from the first
            ' byte.
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            Dim bf As New BinaryFormatter
            ' The binder is attached before Deserialize so that every type name in the stream is
            ' resolved through DeserializationBinder.
            bf.Binder = New DeserializationBinder 'IMPORTANT
            Dim ht As Hashtable = CType(bf.Deserialize(ms), Hashtable)

            ' Keys match the names Save writes; any unrecognized key is skipped without error.
            For Each key As String In ht.Keys
                Select Case key
                    Case "mVersion"
                        SavedAssemblyVersion = CType(ht(key), String)
                    Case "mDeviceName"
                        mDeviceName = CType(ht(key), String)
                    Case "mDeviceType"
                        mDeviceType = CType(ht(key), Hitachi.DeviceSchema.Fdt_DtmDeviceType)
                    Case "mProtocolList"
                        mProtocolList = CType(ht(key), IList(Of String))
                    Case "mParameter"
                        mParameter = CType(ht(key), Soltezo.ModbusComm.DtmParameter)
                        ' The back-reference is not restored by deserialization, so it is set
                        ' again here, and the same is done for mFunction below.
                        mParameter.CommMain = Me
                    Case "mFunction"
                        mFunction = CType(ht(key), Soltezo.ModbusComm.DtmFunction)
                        mFunction.CommMain = Me
                End Select
            Next

            Dim channelName As String
            ' Channels are rebuilt, not deserialized. For example, a list holding the serial-line
            ' UUID produces one ChannelSerialImpl named after the saved PortName value, such as
            ' "COM3".
            For Each prot As String In mProtocolList
                Select Case prot
                    Case ModbusUSBUuid
                        mChannelList.Add(New ChannelUsbImpl(Me))
                    Case ModbusSLUuid
                        Dim channel As New ChannelSerialImpl(Me)
                        ' The PortName entry must exist in VariantList when the serial protocol is
                        ' present, because its value names the channel.
                        channelName = mParameter.VariantList("PortName").ToValue()
                        channel.ChannelName = channelName
                        mChannelList.Add(channel)
                    Case ModbusTCPUuid
                        mChannelList.Add(New ChannelTcpImpl(Me))
                    Case Else
                        SharedResource.TraceEvent(TraceEventType.Warning, 0, "Unknown protocol : " + prot)
                End Select
            Next

            'Initialize Function
            mFunction.Init()
            ' Called after Init, once the deserialized parameters and channels are in place.
            mFunction.InitAfterPreload()

            ' Priority order for the description text: serial line first, then TCP, then USB as
            ' the fallback when neither of the first two UUIDs is listed.
            If mProtocolList.Contains(ModbusSLUuid) Then
                'Initialize DeviceTypeInformation
                mParameter.DeviceTypeInformation = String.Format(My.Resources.DeviceTypeSLInformation, ModbusSLName, mParameter.VariantList("PortName").ToValue())
            ElseIf mProtocolList.Contains(ModbusTCPUuid) Then
                'Initialize DeviceTypeInformation
                'Need to get from schema.
                Dim isGetProtocolName As Boolean = False
                ' Takes the name of the first BusCategory inside the first BusCategories group
                ' that has any; the flag breaks the outer loop once a name is found. If none
                ' exists, the shared name keeps its previous value.
                For Each ProtocolType As Hitachi.DeviceSchema.Fdt_BusCategories In mParameter.DeviceTypeInfo.BusCategories
                    For Each protocol As Hitachi.DeviceSchema.Fdt_BusCategory In ProtocolType.BusCategory
                        ModbusTCPName = protocol.busCategoryName
                        isGetProtocolName = True
                        Exit For
                    Next
                    If isGetProtocolName = True Then
                        Exit For
                    End If
                Next

                ' Formats the TCP description template with the bus-category name found above.
                mParameter.DeviceTypeInformation = String.Format(My.Resources.DeviceTypeTCPInformation, ModbusTCPName)
            Else
                'Initialize DeviceTypeInformation
                mParameter.DeviceTypeInformation = String.Format(My.Resources.DeviceTypeUSBInformation, ModbusUSBName)
            End If

        Catch ex As Exception
            ' Logs the failure with its stack trace, then rethrows so the host sees that Load
            ' failed; Finally still closes the memory stream.
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbLf + ex.StackTrace)
            Throw
        Finally
            ms.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Writes a hashtable of the six persisted values with BinaryFormatter. The key names must stay
    ''' in step with the Select Case in Load. The dirty flag is cleared only after a write that does
    ''' not throw, and only when fClearDirty is set.
    ''' </summary>
    Public Sub Save(ByVal pStm As System.Runtime.InteropServices.UCOMIStream, ByVal fClearDirty As Boolean) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.Save
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IPersistStreamInit::Save")
        If pStm Is Nothing Then
            Return
        End If

        Dim ms As System.IO.Stream = New System.IO.MemoryStream()
        Try
            Dim bf As BinaryFormatter = New BinaryFormatter()
            Dim ht As Hashtable = New Hashtable
            ' The version is stored under "mVersion"; Load reads it back into a local variable
            ' only.
            Dim AssemblyVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

            ht.Add("mVersion", AssemblyVersion)
            ht.Add("mDeviceName", mDeviceName)
            ht.Add("mDeviceType", mDeviceType)
            ht.Add("mProtocolList", mProtocolList)
            ht.Add("mParameter", mParameter)
            ht.Add("mFunction", mFunction)

            ' Serialize leaves the memory stream positioned at its end.
            bf.Serialize(ms, ht)
            ' Rewinding is needed so that Read copies the serialized bytes from the start.
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            Dim szBuffer As Long = ms.Length
            ' As in Load, the bound makes the array one byte longer than the data; the spare byte
            ' is never written out.
            Dim buffer(CType(szBuffer, Integer)) As Byte
            ms.Read(buffer, 0, CType(szBuffer, Integer))
            ' IntPtr.Zero is passed for the written-count output, so the number of bytes written
            ' is not checked.
            pStm.Write(buffer, CType(szBuffer, Integer), IntPtr.Zero)

        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbLf + ex.StackTrace)
            Throw
        Finally
            ms.Close()
        End Try

        ' Skipped when the Try block rethrows, so a failed save leaves the flag as it was.
        If fClearDirty Then
            mbRequiresSave = False
        End If
    End Sub

#Region " IDtm Interface Methods Implementation "

    ''' <summary>
    ''' Accepts any user information and always reports success.
    ''' </summary>
    Public Function Config(ByVal userInfo As String) As Boolean Implements Jigfdt.Fdt100.IDtm.Config
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::Config")
        Return True
    End Function

    ''' <summary>
    ''' Stores the tag and container and sets the shared schema path used by the XdrSchema classes.
    ''' It must run before GetDeviceStatus and SetParameters, which use the container and the schema
    ''' path.
    ''' </summary>
    Public Function Environment(ByVal systemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean Implements Jigfdt.Fdt100.IDtm.Environment
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::Environment")

        mSystemTag = systemTag
        mIFdtContainer = container
        ' The container must be non-null here, since it is dereferenced at once.
        mSchemaPath = mIFdtContainer.GetXmlSchemaPath

        ' The schema path is shared, so every instance uses the path supplied by the last
        ' Environment call.
        Hitachi.DeviceSchema.XdrSchemaXmlDocument.SchemaPath = mSchemaPath

        'Add EventHandler (Dialog Closed)
        AddHandler SerialParamSetting.ActiveXControlClosingHandler, SLPClosingHandler
        ' These six subscriptions attach to shared events on the dialog classes; PrepareToRelease
        ' removes the same delegates.
        AddHandler SerialParamSetting.ApplicationClosedHandler, SLPClosedHandler
        AddHandler SlaveAddressSetting.ActiveXControlClosingHandler, SAClosingHandler
        AddHandler SlaveAddressSetting.ApplicationClosedHandler, SAClosedHandler
        AddHandler TcpParamSetting.ActiveXControlClosingHandler, TCPPClosingHandler
        AddHandler TcpParamSetting.ApplicationClosedHandler, TCPPClosedHandler

        ' A fresh environment always starts with the device status "ok".
        mDeviceStatus = "ok"

        Return True
    End Function

    ''' <summary>
    ''' Returns the function XML regardless of operationState; mFunction must already exist from
    ''' InitNew1 or Load.
    ''' </summary>
    Public Function GetFunctions(ByVal operationState As String) As String Implements Jigfdt.Fdt100.IDtm.GetFunctions
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::GetFunctions")
        Return mFunction.GetXmlDocument
    End Function

    ''' <summary>
    ''' Sets up a new device from the deviceType XML. It takes the first DtmDeviceType, its first
    ''' version name and all its bus categories, then builds parameters, channels, the default port,
    ''' the description text and the function attributes. Any exception is traced at Information
    ''' level and the method returns False.
    ''' </summary>
    Public Function InitNew1(ByVal deviceType As String) As Boolean Implements Jigfdt.Fdt100.IDtm.InitNew
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::InitNew")
        Dim ReturnValue As Boolean = False
        Try
            'Detarmine Protocol
            Dim initSchema As Hitachi.DeviceSchema.DTMInitSchema = _
                New Hitachi.DeviceSchema.DTMInitSchema()
            ' Parses the host's XML into the schema object; malformed input throws and ends in the
            ' Catch below.
            initSchema.Deserialize(deviceType)
            ' With no DtmDeviceType entries, the type, name and protocol list keep their prior
            ' values, and setup continues with those.
            If initSchema.Items.DtmDeviceType.Length >= 1 Then
                mDeviceType = initSchema.Items.DtmDeviceType(0)
                If initSchema.Items.DtmDeviceType(0).VersionInformation.Length >= 1 Then
                    mDeviceName = initSchema.Items.DtmDeviceType(0).VersionInformation(0).name
                End If
                ' Appends every bus category of every group to the list. The list is not cleared
                ' first, so it builds on whatever it already held.
                For Each ProtocolType As Hitachi.DeviceSchema.Fdt_BusCategories In initSchema.Items.DtmDeviceType(0).BusCategories
                    For Each protocol As Hitachi.DeviceSchema.Fdt_BusCategory In ProtocolType.BusCategory
                        mProtocolList.Add(protocol.busCategory)
                    Next
                Next
            End If

            ' The parameter object needs its back-reference and Init before SetDeviceType receives
            ' the chosen device type.
            mParameter = New Soltezo.ModbusComm.DtmParameter
            mParameter.CommMain = Me
            mParameter.Init()
            ' The TCP branch below reads DeviceTypeInfo, so this call must come first.
            mParameter.SetDeviceType(mDeviceType)

            'Initialize channel
            For Each prot As String In mProtocolList
                ' Same protocol-to-channel mapping as Load, except that the serial channel is not
                ' named here.
                Select Case prot
                    Case ModbusUSBUuid
                        mChannelList.Add(New ChannelUsbImpl(Me))
                    Case ModbusSLUuid
                        mChannelList.Add(New ChannelSerialImpl(Me))
                    Case ModbusTCPUuid
                        mChannelList.Add(New ChannelTcpImpl(Me))
                    Case Else
                        SharedResource.TraceEvent(TraceEventType.Warning, 0, "Unknown protocol : " + prot)
                End Select
            Next

            'Get All Serial port names
            Dim ports() As String
            ' Lists the serial ports present on this machine now; the order is as returned, with
            ' no sorting.
            ports = System.IO.Ports.SerialPort.GetPortNames

            ' Defaults PortName to the first port found, or to an empty string when the machine
            ' has no serial ports.
            If ports.Length <> 0 Then
                mParameter.VariantList("PortName").SetValue(ports.GetValue(0))
            Else
                mParameter.VariantList("PortName").SetValue(String.Empty)
            End If

            'Initialize DeviceTypeInformation
            If mProtocolList.Contains(ModbusSLUuid) Then
                ' Uses the same first port, or empty, so the description agrees with the default
                ' PortName.
                mParameter.DeviceTypeInformation = _
                    String.Format(My.Resources.DeviceTypeSLInformation, ModbusSLName, If(ports.Length <> 0, ports(0), String.Empty))

            ElseIf mProtocolList.Contains(ModbusTCPUuid) Then
                'Get Modbus TCP Protocol Name from schema
                'Need to get from schema.
                Dim isGetProtocolName As Boolean = False
                ' Same first-bus-category lookup as in Load, here for a newly created device.
                For Each ProtocolType As Hitachi.DeviceSchema.Fdt_BusCategories In mParameter.DeviceTypeInfo.BusCategories
                    For Each protocol As Hitachi.DeviceSchema.Fdt_BusCategory In ProtocolType.BusCategory
                        ModbusTCPName = protocol.busCategoryName
                        isGetProtocolName = True
                        Exit For
                    Next
                    If isGetProtocolName = True Then
                        Exit For
                    End If
                Next

                mParameter.DeviceTypeInformation = String.Format(My.Resources.DeviceTypeTCPInformation, ModbusTCPName)
            Else
                mParameter.DeviceTypeInformation = String.Format(My.Resources.DeviceTypeUSBInformation, ModbusUSBName)
            End If

            'Initialize Function
            mFunction = New DtmFunction(Me)
            mFunction.Init()

            ' Shows and enables only the parameterize function for the chosen protocol: the serial
            ' one if serial is listed, otherwise the TCP one. A USB-only device changes neither.
            If mProtocolList.Contains(ModbusSLUuid) Then
                Dim attr As FunctionAttribute = New FunctionAttribute
                Dim connectionInfo As Boolean = mFunction.GetFunctionAttribute("SerialCommParameterize", attr)
                If connectionInfo = True Then
                    ' Attributes are Byte flags: 1 enables the function and 0 unhides it. They are
                    ' written back only if the lookup found the function.
                    attr.Enabled = CType(1, Byte)
                    attr.Hidden = CType(0, Byte)
                    mFunction.SetFunctionAttribute("SerialCommParameterize", attr)
                End If

            ElseIf mProtocolList.Contains(ModbusTCPUuid) Then
                Dim attr As FunctionAttribute = New FunctionAttribute
                Dim connectionInfo As Boolean = mFunction.GetFunctionAttribute("TcpParameterize", attr)
                If connectionInfo = True Then
                    attr.Enabled = CType(1, Byte)
                    attr.Hidden = CType(0, Byte)
                    mFunction.SetFunctionAttribute("TcpParameterize", attr)
                End If
            End If

            ' Reached only when every step above succeeded.
            ReturnValue = True
        Catch ex As Exception
            ' Failures are traced but not rethrown, so the host sees only the False result.
            SharedResource.TraceEvent(TraceEventType.Information, 0, ex.Message + vbCr + ex.StackTrace)
        End Try

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Reads functionId from the first FDTFunctionCall of the first item and hands it with invokeId
    ''' to StartFunction. Returns False when no ID is present; any exception, including an index
    ''' error from an empty call, is logged and also gives False.
    ''' </summary>
    Public Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IDtm.InvokeFunctionRequest
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::InvokeFunctionRequest")
        Dim ret As Boolean = False
        Try
            Dim fc As Hitachi.DeviceSchema.DTMFunctionCallSchema = _
                New Hitachi.DeviceSchema.DTMFunctionCallSchema()
            fc.Deserialize(functionCall)
            If fc.Items(0).FDTFunctionCall(0).functionIdSpecified = False Then
                Return False
            End If
            Dim ProcID As Integer = fc.Items(0).FDTFunctionCall(0).functionId
            ret = mFunction.StartFunction(invokeId, ProcID)
        Catch err As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, err.Message + vbCr + err.StackTrace)
            ret = False
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Deletion is refused while any channel still has linked or online child DTMs; every channel
    ''' is checked, not just the first.
    ''' </summary>
    Public Function PrepareToDelete() As Boolean Implements Jigfdt.Fdt100.IDtm.PrepareToDelete
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::PrepareToDelete")

        Dim result As Boolean = True

        'Check Linked-DTM Status
        For Each chnl As Soltezo.ModbusComm.IChannel In mChannelList
            If chnl.LinkedDtmList.Count <> 0 Then
                result = False
            End If
            If chnl.OnlineDtmList.Count <> 0 Then
                result = False
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Disposes the function object, detaches the dialog handlers and, if the container supports
    ''' IDtmEvents, notifies it with the still-valid system tag. Only then are references cleared.
    ''' The notification must come before mSystemTag is blanked.
    ''' </summary>
    Public Function PrepareToRelease() As Boolean Implements Jigfdt.Fdt100.IDtm.PrepareToRelease
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::PrepareToRelease")

        'Notify PreparedToRelease to ContainerApplication
        If mFunction IsNot Nothing Then mFunction.Dispose()
        ' Removes the exact delegate instances Environment added, so this instance stops reacting
        ' to dialog events.
        RemoveHandler SerialParamSetting.ActiveXControlClosingHandler, SLPClosingHandler
        RemoveHandler SerialParamSetting.ApplicationClosedHandler, SLPClosedHandler
        RemoveHandler SlaveAddressSetting.ActiveXControlClosingHandler, SAClosingHandler
        RemoveHandler SlaveAddressSetting.ApplicationClosedHandler, SAClosedHandler
        RemoveHandler TcpParamSetting.ActiveXControlClosingHandler, TCPPClosingHandler
        RemoveHandler TcpParamSetting.ApplicationClosedHandler, TCPPClosedHandler

        If TypeOf mIFdtContainer Is Jigfdt.Fdt100.IDtmEvents Then
            Dim events As Jigfdt.Fdt100.IDtmEvents = CType(mIFdtContainer, Jigfdt.Fdt100.IDtmEvents)
            events.OnPreparedToRelease(mSystemTag)
        End If

        ' After this, the container, parameter and function are Nothing, so interface calls that
        ' use them would fail until Environment and Load or InitNew1 run again.
        mSystemTag = ""
        mIFdtContainer = Nothing
        mParameter = Nothing
        mFunction = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Closes every channel, continuing even after a failure. Only when all channels closed and the
    ''' container supports IDtmEvents does it clear the online flag and raise
    ''' OnOnlineStateChanged(False) and OnPreparedToReleaseCommunication. A single failed Close
    ''' returns False with no notifications.
    ''' </summary>
    Public Function PrepareToReleaseCommunication() As Boolean Implements Jigfdt.Fdt100.IDtm.PrepareToReleaseCommunication
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::PrepareToReleaseCommunication")
        Dim result As Boolean = True
        For Each fdtChnl As Jigfdt.Fdt100.IFdtChannel In mChannelList
            Dim chnl As IChannel
            If TypeOf fdtChnl IsNot IChannel Then
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "Channel interface is missmatch.")
            End If

            chnl = CType(fdtChnl, IChannel)
            Dim result1 As Boolean = chnl.Close()
            If result1 = False Then
                result = False
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "Operation for close the channel is failed.")
            End If
        Next

        If result = True Then
            If TypeOf mIFdtContainer Is Jigfdt.Fdt100.IDtmEvents Then
                mChannelOpenStatus = False
                Dim events As Jigfdt.Fdt100.IDtmEvents = CType(mIFdtContainer, Jigfdt.Fdt100.IDtmEvents)
                events.OnOnlineStateChanged(mSystemTag, False)
                events.OnPreparedToReleaseCommunication(mSystemTag)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' The enabled argument is not stored; the call always succeeds.
    ''' </summary>
    Public Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean Implements Jigfdt.Fdt100.IDtm.PrivateDialogEnabled
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::PrivateDialogEnabled")
        Return True
    End Function

    ''' <summary>
    ''' Only resets the device status to "ok"; the channels are left as they are.
    ''' </summary>
    Public Function ReleaseCommunication() As Boolean Implements Jigfdt.Fdt100.IDtm.ReleaseCommunication
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::ReleaseCommunication")
        mDeviceStatus = "ok"
        Return True
    End Function

    ''' <summary>
    ''' Calls Init then Open on each channel. result becomes True if at least one channel opens,
    ''' since initResult is always True. Only then, and only if the container supports IDtmEvents,
    ''' is the online flag set and OnOnlineStateChanged(True) sent.
    ''' </summary>
    Public Function SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean Implements Jigfdt.Fdt100.IDtm.SetCommunication
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::SetCommunication")
        Dim result As Boolean = False
        Dim initResult As Boolean = True
        For Each fdtChnl As Jigfdt.Fdt100.IFdtChannel In mChannelList
            Dim chnl As IChannel
            If TypeOf fdtChnl IsNot IChannel Then
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "Channel interface is missmatch.")
            End If

            chnl = CType(fdtChnl, IChannel)
            ' Init runs before every Open, so each connection attempt starts from freshly
            ' initialized channel state.
            chnl.Init()
            Dim result1 As Boolean = chnl.Open()
            If result1 = True Then
                result = result Or initResult
            Else
                SharedResource.TraceEvent(TraceEventType.Warning, 0, "Operation for open the channel is failed.")
            End If
        Next
        If result = True Then
            If TypeOf mIFdtContainer Is Jigfdt.Fdt100.IDtmEvents Then
                mChannelOpenStatus = True
                Dim events As Jigfdt.Fdt100.IDtmEvents = CType(mIFdtContainer, Jigfdt.Fdt100.IDtmEvents)
                events.OnOnlineStateChanged(mSystemTag, True)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Accepts only the LCIDs of en-US (1033) and ja-JP (1041); any other ID returns False without
    ''' changing anything.
    ''' </summary>
    Public Function SetLanguage(ByVal languageId As Integer) As Boolean Implements Jigfdt.Fdt100.IDtm.SetLanguage
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtm::SetLanguage")

        Dim result As Boolean = False
        Dim en_US As CultureInfo = CultureInfo.GetCultureInfo("en-US")
        Dim ja_JP As CultureInfo = CultureInfo.GetCultureInfo("ja-JP")
        If (languageId = en_US.LCID) Or (languageId = ja_JP.LCID) Then
            result = True
        End If
        Return result
    End Function

#End Region

#Region " IDtmActiveXInformation Interface Methods Implementation "

    ''' <summary>
    ''' Maps the function ID in the call XML to the COM class GUID of the matching settings control:
    ''' 1 is serial line, 2 is station number, 4 is TCP. Any other ID, or a call without an ID,
    ''' returns Nothing. Parse errors go to the caller.
    ''' </summary>
    Public Function GetActiveXGuid(ByVal functionCall As String) As String Implements Jigfdt.Fdt100.IDtmActiveXInformation.GetActiveXGuid
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmActiveXInformation::GetActiveXGuid")
        Dim ActiveXGuid As String = String.Empty
        Try
            Dim fc As Hitachi.DeviceSchema.DTMFunctionCallSchema = _
                New Hitachi.DeviceSchema.DTMFunctionCallSchema()
            fc.Deserialize(functionCall)
            If fc.Items(0).FDTFunctionCall(0).functionIdSpecified = False Then
                Return Nothing
            End If
            Dim ProcID As Integer = fc.Items(0).FDTFunctionCall(0).functionId
            Select Case ProcID
                Case 1
                    ' Serial Line
                    ActiveXGuid = "EFEDA835-F0B4-4711-9CDD-AC55B48F7FF0"
                Case 2
                    ' Station Number
                    ActiveXGuid = "C73E6074-2578-455b-9D38-8D7D64321C57"
                Case 4
                    ' Tcp Setting
                    ActiveXGuid = "F39E36D6-2FDB-4250-A096-206FE9FF0529"
                Case Else
                    ActiveXGuid = Nothing
            End Select
        Catch ex As Exception
            Throw
        End Try
        Return ActiveXGuid
    End Function

    ''' <summary>
    ''' Same ID mapping as GetActiveXGuid. It returns the full .NET type name of each settings
    ''' control, which serves as its ProgId; 1, 2 and 4 are the only IDs mapped.
    ''' </summary>
    Public Function GetActiveXProgId(ByVal functionCall As String) As String Implements Jigfdt.Fdt100.IDtmActiveXInformation.GetActiveXProgId
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmActiveXInformation::GetActiveXProgId")
        Dim ProgIdString As String = String.Empty
        Try
            Dim fc As Hitachi.DeviceSchema.DTMFunctionCallSchema = _
                New Hitachi.DeviceSchema.DTMFunctionCallSchema()
            fc.Deserialize(functionCall)
            If fc.Items(0).FDTFunctionCall(0).functionIdSpecified = False Then
                Return Nothing
            End If
            Dim ProcID As Integer = fc.Items(0).FDTFunctionCall(0).functionId
            Select Case ProcID
                Case 1
                    ' Serial Line
                    ProgIdString = GetType(SerialParamSetting).FullName
                Case 2
                    ' Station Number
                    ProgIdString = GetType(SlaveAddressSetting).FullName
                Case 4
                    ' Tcp Setting
                    ProgIdString = GetType(TcpParamSetting).FullName
                Case Else
                    ProgIdString = Nothing
            End Select
        Catch ex As Exception
            Throw
        End Try
        Return ProgIdString
    End Function

#End Region

#Region " IDtmChannel Interface Methods Implementation "

    ''' <summary>
    ''' Returns the live collection, so the host sees the channels built by Load or InitNew1.
    ''' </summary>
    Public Function GetChannels() As Jigfdt.Fdt100.IFdtChannelCollection Implements Jigfdt.Fdt100.IDtmChannel.GetChannels
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmChannel::GetChannels")
        Return mChannelList
    End Function

#End Region

#Region " IDtmDocumentation Interface Methods Implementation "

    ''' <summary>
    ''' Throws for every call, with a localized message.
    ''' </summary>
    Public Function GetDocumentation(ByVal functionCall As String) As String Implements Jigfdt.Fdt100.IDtmDocumentation.GetDocumentation
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmDocumentation::GetDocumentation")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

#End Region

#Region " IDtmDiagnosis Interface Methods Implementation "

    Public Function Compare() As Boolean Implements Jigfdt.Fdt100.IDtmDiagnosis.Compare
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmDiagnosis::Compare")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

    Public Function InitCompare(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IDtmDiagnosis.InitCompare
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmDiagnosis::InitCompare")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

    Public Function ReleaseCompare() As Boolean Implements Jigfdt.Fdt100.IDtmDiagnosis.ReleaseCompare
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmDiagnosis::ReleaseCompare")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

    Public Function Verify() As Boolean Implements Jigfdt.Fdt100.IDtmDiagnosis.Verify
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmDiagnosis::Verify")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

#End Region

#Region " IDtmInformation Interface Methods Implementation "

    Public Function GetInformation() As String Implements Jigfdt.Fdt100.IDtmInformation.GetInformation
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmInformation::GetInformation")

        Dim informationXml As String = DocTemplate.ReadXmlTextFile(My.Resources.InformationXmlTemplate)

        Dim assem As Assembly = Assembly.GetExecutingAssembly()
        Dim prdAttr As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(assem, GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
        informationXml = informationXml.Replace("@productname@", prdAttr.Product)
        informationXml = informationXml.Replace("@version@", assem.GetName().Version.ToString())

        Return informationXml
    End Function

#End Region

#Region " IDtmOnlineDiagnosis Interface Methods Implementation "

    Public Function Compare1() As String Implements Jigfdt.Fdt100.IDtmOnlineDiagnosis.Compare
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmOnlineDiagnosis::Compare")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

    ''' <summary>
    ''' Loads the device-status template, binds the "fdt" prefix and the default namespace to their
    ''' schema files under the schema path, and writes mDeviceStatus into the statusFlag attribute.
    ''' It returns the document's XML text, so Environment must have set the schema path first.
    ''' </summary>
    Public Function GetDeviceStatus() As String Implements Jigfdt.Fdt100.IDtmOnlineDiagnosis.GetDeviceStatus
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmOnlineDiagnosis::GetDeviceStatus")
        ' Each row pairs a namespace prefix with its schema file; an empty prefix is the default
        ' namespace.
        Dim sbNamespace As String(,) = {{"fdt", "FDTDataTypesSchema.xml"}, {"", "DTMDeviceStatusSchema.xml"}}
        Dim statusXml As String = DocTemplate.ReadXmlTextFile(My.Resources.DeviceStatusXmlTemplate)
        Dim xmlDoc As New XdrXmlDocument(sbNamespace, mSchemaPath)
        Dim result As Boolean = xmlDoc.LoadXmlDoc(statusXml)
        xmlDoc.SetXmlAttrValue("//DtmDeviceStatus/@fdt:statusFlag", mDeviceStatus)
        ' The wrapped object is cast to MSXML's IXMLDOMDocument2 to read its serialized xml
        ' property.
        Return CType(xmlDoc.XmlObject, MSXML2.IXMLDOMDocument2).xml
    End Function

#End Region

#Region " IDtmParameter Interface Methods Implementation "

    ''' <summary>
    ''' Returns the full parameter document; parameterPath is not used to select a part.
    ''' </summary>
    Public Function GetParameters(ByVal parameterPath As String) As String Implements Jigfdt.Fdt100.IDtmParameter.GetParameters
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmParameter::GetParameters")
        Return mParameter.GetXmlDocument
    End Function

    ''' <summary>
    ''' Locks the data set through the container first, and fails with a warning if the lock is
    ''' refused. On a successful update it asks the container to save. NotifyChanged runs whether or
    ''' not the update succeeded, and Finally always releases the lock, even if SetParameter throws.
    ''' </summary>
    Public Function SetParameters(ByVal parameterPath As String, ByVal FdtXmlDocument As String) As Boolean Implements Jigfdt.Fdt100.IDtmParameter.SetParameters
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmParameter::SetParameters")
        Dim ret As Boolean = False
        Dim bret As Boolean = mIFdtContainer.LockDataSet(mSystemTag)
        If bret = True Then
            Try
                bret = mParameter.SetParameter(parameterPath, FdtXmlDocument)
                If bret = True Then
                    ret = True
                    mIFdtContainer.SaveRequest(mSystemTag)
                End If
                mParameter.NotifyChanged()
            Finally
                bret = mIFdtContainer.UnlockDataSet(mSystemTag)
            End Try
        Else
            SharedResource.TraceEvent(TraceEventType.Warning, 0, "Warning: Now parameter is locked. SetParameters can not proceed.")
        End If
        Return ret
    End Function

#End Region

#Region " IDtmSingleInstanceDataAccess Interface Methods Implementation "

    Public Function GetItemList() As String Implements Jigfdt.Fdt100.IDtmSingleInstanceDataAccess.GetItemList
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmSingleInstanceDataAccess::GetItemList")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

    Public Function Read(ByVal itemSelectionList As String) As String Implements Jigfdt.Fdt100.IDtmSingleInstanceDataAccess.Read
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmSingleInstanceDataAccess::Read")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

    Public Function Write(ByVal itemList As String) As String Implements Jigfdt.Fdt100.IDtmSingleInstanceDataAccess.Write
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmSingleInstanceDataAccess::Write")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Function

#End Region

#Region " IFDTEvents Interface Methods Implementation "

    ''' <summary>
    ''' Each channel re-reads the address of the child DTM whose parameters changed, identified by
    ''' its system tag.
    ''' </summary>
    Public Sub OnChildParameterChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IFdtEvents.OnChildParameterChanged
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtEvents::OnChildParameterChanged")

        For Each chnl As Soltezo.ModbusComm.IChannel In Me.mChannelList
            chnl.ReadChildAddress(systemTag)
        Next
    End Sub

    ''' <summary>
    ''' The tag is added even if already listed, so repeated locks leave duplicates.
    ''' </summary>
    Public Sub OnLockDataSet(ByVal systemTag As String, ByVal userName As String) Implements Jigfdt.Fdt100.IFdtEvents.OnLockDataSet
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtEvents::OnLockDataSet")
        mParamLockDtmList.Add(systemTag)
    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements Jigfdt.Fdt100.IFdtEvents.OnParameterChanged
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtEvents::OnParameterChanged")
        Throw New System.NotImplementedException(My.Resources.NoSupportServiceException)
    End Sub

    ''' <summary>
    ''' Removes one occurrence of the tag if present and always returns True, even for a tag that
    ''' was never locked.
    ''' </summary>
    Public Function OnUnlockDataSet(ByVal systemTag As String, ByVal userName As String) As Boolean Implements Jigfdt.Fdt100.IFdtEvents.OnUnlockDataSet
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IFdtEvents::OnUnlockDataSet")
        If mParamLockDtmList.Contains(systemTag) = True Then
            mParamLockDtmList.Remove(systemTag)
        End If
        Return True
    End Function

#End Region

#Region " IDtmApplication Interface Methods Implementation "

    ''' <summary>
    ''' Stops the function started under this invoke ID and always reports success.
    ''' </summary>
    Public Function ExitApplication(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IDtmApplication.ExitApplication
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmApplication::ExitApplication")
        mFunction.StopFunction(invokeId)
        Return True
    End Function

    ''' <summary>
    ''' Same function-ID extraction as InvokeFunctionRequest, then starts the function. A call
    ''' without an ID returns False; exceptions are logged with the raw call XML and also give
    ''' False.
    ''' </summary>
    Public Function StartApplication(ByVal invokeId As String, ByVal functionCall As String, ByVal windowTitle As String) As Boolean Implements Jigfdt.Fdt100.IDtmApplication.StartApplication
        SharedResource.TraceEvent(TraceEventType.Information, 0, "IDtmApplication::StartApplication")
        Dim ReturnValue As Boolean = False
        Try
            Dim fc As Hitachi.DeviceSchema.DTMFunctionCallSchema = New Hitachi.DeviceSchema.DTMFunctionCallSchema()
            fc.Deserialize(functionCall)

            If fc.Items(0).FDTFunctionCall(0).functionIdSpecified = False Then
                Return False
            End If
            Dim ProcID As Integer = fc.Items(0).FDTFunctionCall(0).functionId

            ReturnValue = mFunction.StartFunction(invokeId, ProcID)
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbLf + functionCall)
            ReturnValue = False
        End Try

        Return ReturnValue
    End Function

#End Region

End Class
