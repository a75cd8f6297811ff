Imports System.IO.Ports
Imports Jigfdt.Fdt100

''' <summary>
''' The serial line channel: Modbus RTU on the port the DTM's PortName names, with its serial
''' parameters. A child's address is its SlaveAddress; DeviceConnection frames the requests as
''' on USB, without a header. The port opens with the first connection and closes with the last.
''' </summary>
<ComClass()> _
Public Class ChannelSerialImpl
    Inherits ModbusChannel

    Private mChannelTag As String = Nothing
    Private mPort As SerialPort
    Private mCommResourceLock As New Threading.AutoResetEvent(True)

    Friend Sub New(ByVal parent As CommMainImpl)
        MyBase.New(parent)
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

    Protected Overrides ReadOnly Property ProtocolId As String
        Get
            Return CommMainImpl.ModbusSLUuid
        End Get
    End Property

    Protected Overrides ReadOnly Property ProtocolName As String
        Get
            Return CommMainImpl.ModbusSLName
        End Get
    End Property

    Public Overrides Function GetChannelPath() As String
        Return mCommMainImpl.SystemTag & "/" & ChannelName
    End Function

    Protected Overrides Function ChildAddress(ByVal fdtParameters As String) As String
        Return Byte.Parse(AttributeValue(fdtParameters, "DTMParameterSchema.xml", "//BusInformation/SlaveAddress/@slaveAddress")).ToString()
    End Function

    Friend Overrides Function ChildAddress(ByVal parameters As DtmParameter) As String
        Return parameters.SlaveAddress.ToString()
    End Function

    Protected Overrides Function ConnectAddress(ByVal fieldbusFrame As String) As String
        Return Byte.Parse(AttributeValue(fieldbusFrame, "HITModbusCommunicationSchema.xml", "//ConnectRequest/fdtparam:SlaveAddress/@slaveAddress")).ToString()
    End Function

    Friend Overrides Function Open() As Boolean
        mIsOpened = True
        Return True
    End Function

    Friend Overrides Function Close() As Boolean
        mIsOpened = False
        OnlineDtmList.Clear()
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
    Friend Overrides Function Connect(ByVal conn As DeviceConnection, ByRef response As String) As Boolean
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
        OnlineDtmList(conn.CommunicationReference) = conn
        response = ChannelUsbImpl.cConnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
        Return True
    End Function

    Friend Overrides Function Disconnect(ByVal conn As DeviceConnection, ByRef response As String, ByVal resetFlag As Boolean) As Boolean
        OnlineDtmList.Remove(conn.CommunicationReference)
        If OnlineDtmList.Count = 0 Then ClosePort()
        response = ChannelUsbImpl.cDisconnectResponse.Replace("@communicationReference@", conn.CommunicationReference)
        Return True
    End Function

    ''' <summary>
    ''' Sends a frame after the silent interval that separates RTU frames, dropping any bytes
    ''' still waiting to be read.
    ''' </summary>
    Friend Overrides Function Send(ByVal conn As DeviceConnection, ByVal data() As Byte, ByRef errorResp As String) As Boolean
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
    Friend Overrides Function Receive(ByVal conn As DeviceConnection, ByRef data() As Byte, ByRef errorResp As String) As Boolean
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

End Class
