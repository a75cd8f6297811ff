Imports Jigfdt.Fdt100

''' <summary>
''' The serial line (Modbus RTU on the DTM's port) channel.
''' </summary>
<ComClass()> _
Public Class ChannelSerialImpl
    Implements IFdtChannel
    Implements IChannel

    Private mChannelTag As String = CommMainImpl.ChannelSLName
    Private mCommMainImpl As CommMainImpl
    Private mIsOpened As Boolean = False
    Private mLinkedDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)
    Private mOnlineDtmList As IDictionary(Of String, DeviceConnection) = New Dictionary(Of String, DeviceConnection)

    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
    End Sub

    Public Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements IFdtChannel.GetChannelParameters
        Return Nothing
    End Function

    Public Function GetChannelPath() As String Implements IFdtChannel.GetChannelPath
        Return mCommMainImpl.SystemTag & "/" & mChannelTag
    End Function

    Public Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean Implements IFdtChannel.SetChannelParameters
        Return False
    End Function

    Friend Property ChannelName As String
        Get
            Return mChannelTag
        End Get
        Set(ByVal value As String)
            mChannelTag = value
        End Set
    End Property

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
        Return True
    End Function

    Friend Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean Implements IChannel.Connect
        Throw New NotSupportedException("Connect")
    End Function

    Friend Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean Implements IChannel.Disconnect
        Throw New NotSupportedException("Disconnect")
    End Function

    Friend Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Send
        Throw New NotSupportedException("Send")
    End Function

    Friend Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.Receive
        Throw New NotSupportedException("Receive")
    End Function

    Friend Function MakeCommResponse(ByVal conn As DeviceConnection, ByVal respPdu As Byte(), ByVal reqPdu As PduData) As String Implements IChannel.MakeCommResponse
        Throw New NotSupportedException("MakeCommResponse")
    End Function

    Friend Function MakeCommErrResponse(ByVal conn As DeviceConnection, ByVal type As Integer, Optional ByVal data() As Byte = Nothing) As String Implements IChannel.MakeCommErrResponse
        Throw New NotSupportedException("MakeCommErrResponse")
    End Function

    Friend Function SendPrivate(ByVal conn As DeviceConnection, ByVal type As Integer, ByVal data As Object, ByRef errorResp As String) As Boolean Implements IChannel.SendPrivate
        Throw New NotSupportedException("SendPrivate")
    End Function

    Friend Function ReceivePrivate(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivate
        Throw New NotSupportedException("ReceivePrivate")
    End Function

    Friend Function ReceivePrivateForBackground(ByVal conn As DeviceConnection, ByVal size As UInteger, ByRef data() As Byte, ByRef errorResp As String) As Boolean Implements IChannel.ReceivePrivateForBackground
        Throw New NotSupportedException("ReceivePrivateForBackground")
    End Function

    Friend Function MakeCommResponsePrivate(ByVal conn As DeviceConnection, ByVal respData() As Byte) As String Implements IChannel.MakeCommResponsePrivate
        Throw New NotSupportedException("MakeCommResponsePrivate")
    End Function

    Public Sub ReadChildAddress(ByVal systemTag As String) Implements IChannel.ReadChildAddress
    End Sub

    Friend Sub WriteChildAddress(ByVal systemTag As String, ByVal fieldbusFrame As String) Implements IChannel.WriteChildAddress
    End Sub

End Class
