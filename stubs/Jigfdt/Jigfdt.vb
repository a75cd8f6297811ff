' Stand-in for the FDT frame's interop library (Jigfdt): the FDT 1.x interfaces that the
' communication DTM implements and the frame's interfaces it calls, with only the members the
' project uses. The frame application (the host) is not rebuilt; stubs/Frame plays it.
Namespace Fdt100

    ' Implemented by the DTM and its channels.
    Public Interface IDtm
        Function Config(ByVal userInfo As String) As Boolean
        Function Environment(ByVal systemTag As String, ByVal container As IFdtContainer) As Boolean
        Function GetFunctions(ByVal operationState As String) As String
        Function InitNew(ByVal deviceType As String) As Boolean
        Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean
        Function PrepareToDelete() As Boolean
        Function PrepareToRelease() As Boolean
        Function PrepareToReleaseCommunication() As Boolean
        Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean
        Function ReleaseCommunication() As Boolean
        Function SetCommunication(ByVal communication As IFdtCommunication) As Boolean
        Function SetLanguage(ByVal languageId As Integer) As Boolean
    End Interface

    Public Interface IDtmActiveXInformation
        Function GetActiveXGuid(ByVal functionCall As String) As String
        Function GetActiveXProgId(ByVal functionCall As String) As String
    End Interface

    Public Interface IDtmChannel
        Function GetChannels() As IFdtChannelCollection
    End Interface

    Public Interface IDtmDocumentation
        Function GetDocumentation(ByVal functionCall As String) As String
    End Interface

    Public Interface IDtmDiagnosis
        Function Compare() As Boolean
        Function InitCompare(ByVal systemTag As String) As Boolean
        Function ReleaseCompare() As Boolean
        Function Verify() As Boolean
    End Interface

    Public Interface IDtmInformation
        Function GetInformation() As String
    End Interface

    Public Interface IDtmOnlineDiagnosis
        Function Compare() As String
        Function GetDeviceStatus() As String
    End Interface

    Public Interface IDtmParameter
        Function GetParameters(ByVal parameterPath As String) As String
        Function SetParameters(ByVal parameterPath As String, ByVal FdtXmlDocument As String) As Boolean
    End Interface

    Public Interface IDtmSingleInstanceDataAccess
        Function GetItemList() As String
        Function Read(ByVal itemSelectionList As String) As String
        Function Write(ByVal itemList As String) As String
    End Interface

    Public Interface IFdtEvents
        Sub OnChildParameterChanged(ByVal systemTag As String)
        Sub OnLockDataSet(ByVal systemTag As String, ByVal userName As String)
        Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String)
        Function OnUnlockDataSet(ByVal systemTag As String, ByVal userName As String) As Boolean
    End Interface

    Public Interface IDtmApplication
        Function ExitApplication(ByVal invokeId As String) As Boolean
        Function StartApplication(ByVal invokeId As String, ByVal functionCall As String, ByVal windowTitle As String) As Boolean
    End Interface

    Public Interface IFdtChannel
        Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String
        Function GetChannelPath() As String
        Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean
    End Interface

    Public Interface IFdtChannelSubTopology
        Sub OnAddChild(ByVal childsystemTag As String)
        Sub OnRemoveChild(ByVal childsystemTag As String)
        Function ScanRequest(ByVal invokeId As String) As Boolean
        Function ValidateAddChild(ByVal childsystemTag As String) As Boolean
        Function ValidateRemoveChild(ByVal childsystemTag As String) As Boolean
    End Interface

    Public Interface IFdtCommunication
        Sub Abort(ByVal fieldbusFrame As String)
        Function ConnectRequest(ByVal callBack As IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean
        Function DisconnectRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean
        Function GetSupportedProtocols() As String
        Function SequenceBegin(ByVal fieldbusFrame As String) As Boolean
        Function SequenceEnd(ByVal fieldbusFrame As String) As Boolean
        Function SequenceStart(ByVal fieldbusFrame As String) As Boolean
        Function TransactionRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean
    End Interface

    Public Interface IFdtFunctionBlockData
        Function GetFBInstanceData(ByVal systemTag As String) As String
        Function SelectFBInstance(ByVal systemTag As String) As Boolean
    End Interface

    ' Implemented by the frame (the container handed to IDtm.Environment) and by device DTMs.
    Public Interface IFdtContainer
        Function GetXmlSchemaPath() As String
        Function LockDataSet(ByVal systemTag As String) As Boolean
        Function UnlockDataSet(ByVal systemTag As String) As Boolean
        Function SaveRequest(ByVal systemTag As String) As Boolean
    End Interface

    Public Interface IDtmEvents
        Sub OnApplicationClosed(ByVal invokeId As String)
        Sub OnPreparedToRelease(ByVal systemTag As String)
        Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean)
        Sub OnPreparedToReleaseCommunication(ByVal systemTag As String)
        Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String)
        Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean)
        Sub OnScanResponse(ByVal invokeId As String, ByVal response As String)
        Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String)
    End Interface

    Public Interface IFdtTopology
        Function GetDtmForSystemTag(ByVal systemTag As String) As Object
        Function ReleaseDtmForSystemTag(ByVal systemTag As String) As Boolean
        Function GetParentNodes(ByVal systemTag As String) As String
    End Interface

    Public Interface IFdtActiveX
        Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean
    End Interface

    Public Interface IFdtCommunicationEvents
        Sub OnAbort(ByVal communicationReference As String)
        Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String)
        Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String)
        Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String)
    End Interface

    ' Implemented by a DTM's ActiveX controls, which the frame creates from their ProgId.
    Public Interface IDtmActiveXControl
        Function Init(ByVal dtm As IDtm, ByVal functionCall As String, ByVal invokeId As String) As Boolean
        Function PrepareToRelease() As Boolean
    End Interface

    Public Interface IFdtChannelCollection
        Inherits IEnumerable
    End Interface

End Namespace

Namespace COMInterop

    ' IPersistStreamInit, as the frame calls it to save and load a DTM instance.
    Public Interface UCOMIPersistStreamInit
        ''' <summary>
        ''' The members are declared in a different order from the COM IPersistStreamInit interface,
        ''' whose slots after IUnknown run GetClassID, IsDirty, Load, Save, GetSizeMax, InitNew. No
        ''' Guid or ComImport attribute is given, so in this stub they are ordinary managed members,
        ''' not the COM interface the frame calls through its fixed IID and slot order.
        ''' </summary>
        Sub GetClassID(ByRef pClassID As System.Guid)
        Sub GetSizeMax(ByRef pcbSize As Long)
        Sub InitNew()
        Function IsDirty() As Integer
        Sub Load(ByVal pStm As System.Runtime.InteropServices.UCOMIStream)
        Sub Save(ByVal pStm As System.Runtime.InteropServices.UCOMIStream, ByVal fClearDirty As Boolean)
    End Interface

End Namespace
