' Shared definitions for the communication layer: a keep-alive switch, the contract an application
' object exposes, and the contracts for channels and trace channels that act on a
' DeviceConnection. Channel and trace methods mostly return a Boolean for success and hand back
' data, sizes, flags or an error response string through ByRef parameters. The IP-type and
' communication-error enums give named integer codes, and their order fixes their numeric values.
Imports System.Runtime.InteropServices

#Region "IF interface"

''' <summary>
''' Explicit values make Disable map to 0 and Enable to 1 when converted to or from Integer.
''' </summary>
Friend Enum EnumKeepAlive
    Disable = 0
    Enable = 1
End Enum

''' <summary>
''' ComVisible(False) keeps this interface out of the COM type library even if the assembly is
''' otherwise exposed to COM.
''' </summary>
<ComVisible(False)> _
Public Interface IApplication
    Property InvokeId() As String
    Property FunctionId() As Integer
    Function RequestToClose() As Boolean
End Interface

''' <summary>
''' Each call names the connection and an InvokeId, returns True on success and writes its results
''' into the ByRef arguments, so callers must read those only after a True result.
''' </summary>
Friend Interface IHITInvTraceChannel
    'function
    Function GetTraceData(ByVal conn As DeviceConnection, ByVal InvokeId As String, ByRef traceData As Byte(), ByRef len As Integer, ByRef moreData As Boolean, ByRef endOfTrace As Boolean) As Boolean
    ''' <summary>
    ''' Same shape as GetTraceData but without the endOfTrace flag; the caller learns whether more
    ''' data follows only through moreData.
    ''' </summary>
    Function GetTracePackData(ByVal conn As DeviceConnection, ByVal InvokeId As String, ByRef traceData As Byte(), ByRef len As Integer, ByRef moreData As Boolean) As Boolean
    Function StartTraceA(ByVal conn As DeviceConnection, ByVal InvokeId As String, ByVal unitSize As UShort, ByVal buffSize As UShort, ByVal packSize As UShort, ByVal traceMode As Byte, ByVal dispMode As Byte) As Boolean
    Function StartTraceB(ByVal conn As DeviceConnection, ByVal InvokeId As String, ByVal unitSize As UShort, ByVal buffSize As UShort, ByVal packSize As UShort, ByVal traceMode As Byte, ByVal dispMode As Byte) As Boolean
    Function StopTrace(ByVal conn As DeviceConnection, ByVal InvokeId As String) As Boolean
    ''' <summary>
    ''' One call reports the state code, the readable trace size, the readable pack count and a
    ''' control byte together.
    ''' </summary>
    Function ReadTraceState(ByVal conn As DeviceConnection, ByVal InvokeId As String, ByRef state As UShort, ByRef readableTraceSize As Integer, ByRef readablePackCount As Integer, ByRef controlField As Byte) As Boolean
End Interface

''' <summary>
''' Send and Receive exchange raw byte arrays over a DeviceConnection, while the Private variants
''' take a type code or an expected size and have a separate response builder.
''' </summary>
Friend Interface IChannel
    Sub Init()
    Function Open() As Boolean
    Function Close() As Boolean
    Function Connect(ByVal connection As DeviceConnection, ByRef response As String) As Boolean
    Function Disconnect(ByVal connection As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean
    Function Send(ByVal conn As DeviceConnection, ByVal data As Byte(), ByRef errorResp As String) As Boolean
    Function Receive(ByVal conn As DeviceConnection, ByRef data As Byte(), ByRef errorResp As String) As Boolean
    Function MakeCommResponse(ByVal conn As DeviceConnection, ByVal rspPdu As Byte(), ByVal reqPdu As PduData) As String
    ''' <summary>
    ''' data is optional and defaults to Nothing, so callers may pass only the connection and an
    ''' integer type code.
    ''' </summary>
    Function MakeCommErrResponse(ByVal conn As DeviceConnection, ByVal type As Integer, Optional ByVal data As Byte() = Nothing) As String
    Function SendPrivate(ByVal conn As DeviceConnection, ByVal type As Integer, ByVal data As Object, ByRef errorResp As String) As Boolean
    Function ReceivePrivate(ByVal conn As DeviceConnection, ByVal size As UInt32, ByRef data As Byte(), ByRef errorResp As String) As Boolean
    Function ReceivePrivateForBackground(ByVal conn As DeviceConnection, ByVal size As UInt32, ByRef data As Byte(), ByRef errorResp As String) As Boolean
    Function MakeCommResponsePrivate(ByVal conn As DeviceConnection, ByVal respData As Byte()) As String
    Sub ReadChildAddress(ByVal systemTag As String)
    Sub WriteChildAddress(ByVal systemTag As String, ByVal fieldbusFrame As String)
    ''' <summary>
    ''' Both lists are keyed by String and are read-only properties, so implementers decide how the
    ''' dictionaries are filled.
    ''' </summary>
    ReadOnly Property LinkedDtmList() As IDictionary(Of String, DeviceConnection)
    ReadOnly Property OnlineDtmList() As IDictionary(Of String, DeviceConnection)
End Interface

#End Region

#Region "EnumPrivate"
''' <summary>
''' Invalid is 0; IPv4, IPv6 and Empty follow implicitly as 1, 2 and 3.
''' </summary>
Friend Enum IpType As Integer
    Invalid = 0
    IPv4
    IPv6
    Empty
End Enum

' <summary>
' 通信エラーパラメータ用Enumクラス
' </summary>
<ComVisible(False)> _
Friend Enum CommunicationErrorArgs As Integer
    ''' <summary>
    ''' Values are implicit, from abort = 0 up to ErrAccessDenied = 15. Inserting or reordering
    ''' members shifts every later number, which changes the meaning of any value stored or compared
    ''' as an Integer.
    ''' </summary>
    abort
    busy
    invalidCommunicationReference
    noConnection
    noParallelServices
    noPendingRequest
    unknownError
    timeout
    dtmSpecific
    notSupportedFeature
    sequenceTimeExpired
    ErrDeviceBusy
    ErrDeviceNotFound
    ErrDataFormatFault
    ErrTimeOutGuardTime
    ErrAccessDenied
End Enum

#End Region
