' The child device DTM the stand-in frame plays: it holds a drive's bus address, gives it as its
' FDT parameters, and prints what arrives through its IFdtCommunicationEvents.
Imports System.Text.RegularExpressions
Imports Jigfdt.Fdt100

Public Class ChildDtm
    Implements IDtm, IDtmParameter, IFdtCommunicationEvents

    Public ReadOnly SystemTag As String
    ''' <summary>
    ''' The bus address: "usb SLAVEID ADDRESS [HEADER]", "tcp HOST PORT UNIT" or "sl ADDRESS".
    ''' </summary>
    Public Address As String()
    ''' <summary>
    ''' The communication reference of the last connect response.
    ''' </summary>
    Public CommunicationReference As String = String.Empty

    Public Sub New(ByVal systemTag As String, ByVal address As String())
        Me.SystemTag = systemTag
        Me.Address = address
    End Sub

    Private Sub Callback(ByVal name As String, ByVal ParamArray args() As Object)
        Frame.Print("> " & SystemTag & "." & name & "(" & String.Join(", ", args) & ")")
    End Sub

    ''' <summary>
    ''' The address as the communication schemas write it, an mb:ModbusUSB element.
    ''' </summary>
    Public Function AddressElement() As String
        If Address(0) = "sl" Then Return "<fdtparam:SlaveAddress slaveAddress=""" & Address(1) & """/>"
        If Address(0) = "tcp" Then Return "<mb:ModbusTCP tcpAddress=""" & Address(1) & """ tcpPort=""" & Address(2) & """ slaveAddress=""" & Address(3) & """/>"
        Dim header As String = If(Address.Length > 3, " usbHeader=""" & Address(3) & """", "")
        Return "<mb:ModbusUSB slaveId=""" & Address(1) & """ slaveAddress=""" & Address(2) & """" & header & "/>"
    End Function

    ''' <summary>
    ''' The connect request of this child, at its address.
    ''' </summary>
    Public Function ConnectFrame() As String
        Return Frame.CommunicationFrame("<ConnectRequest fdt:systemTag=""" & SystemTag & """>" & AddressElement() & "</ConnectRequest>")
    End Function

    ''' <summary>
    ''' A request element with this child's communication reference put in.
    ''' </summary>
    Public Function RequestFrame(ByVal request As String) As String
        Return Frame.CommunicationFrame(Regex.Replace(request, "^<(\w+)", "<$1 communicationReference=""" & CommunicationReference & """"))
    End Function

    Private Function SlaveAddress() As String
        Select Case Address(0)
            Case "sl" : Return Address(1)
            Case "tcp" : Return Address(3)
            Case Else : Return Address(2)
        End Select
    End Function

    Public Function GetParameters(ByVal parameterPath As String) As String Implements IDtmParameter.GetParameters
        Return "<FDT xmlns=""x-schema:DTMParameterSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:mb=""x-schema:HITModbusAddressSchema.xml"">" &
            "<DtmDevice><BusInformation><SlaveAddress slaveAddress=""" & SlaveAddress() & """/>" &
            If(Address(0) = "sl", "", "<UserDefinedBus>" & AddressElement() & "</UserDefinedBus>") & "</BusInformation>" &
            "<fdt:DtmVariables name=""" & SystemTag & """/></DtmDevice></FDT>"
    End Function

    ''' <summary>
    ''' Takes the address the document's bus information gives.
    ''' </summary>
    Public Function SetParameters(ByVal parameterPath As String, ByVal xmlDocument As String) As Boolean Implements IDtmParameter.SetParameters
        Callback("SetParameters", parameterPath, xmlDocument)
        Dim slave As Match = Regex.Match(xmlDocument, "<SlaveAddress slaveAddress=""(\d+)""")
        If Address(0) = "sl" AndAlso slave.Success Then
            Address = {"sl", slave.Groups(1).Value}
            Return True
        End If
        Dim tcp As Match = Regex.Match(xmlDocument, "ModbusTCP tcpAddress=""([^""]*)"" tcpPort=""(\d+)"" slaveAddress=""(\d+)""")
        If tcp.Success Then
            Address = {"tcp", tcp.Groups(1).Value, tcp.Groups(2).Value, tcp.Groups(3).Value}
            Return True
        End If
        Dim usb As Match = Regex.Match(xmlDocument, "ModbusUSB slaveId=""([^""]*)"" slaveAddress=""(\d+)""(?: usbHeader=""(\w*)"")?")
        If Not usb.Success Then Return False
        Address = If(usb.Groups(3).Success, {"usb", usb.Groups(1).Value, usb.Groups(2).Value, usb.Groups(3).Value}, {"usb", usb.Groups(1).Value, usb.Groups(2).Value})
        Return True
    End Function

    Public Overridable Sub OnAbort(ByVal communicationReference As String) Implements IFdtCommunicationEvents.OnAbort
        Callback("OnAbort", communicationReference)
    End Sub

    Public Overridable Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnConnectResponse
        Dim reference As Match = Regex.Match(response, "<ConnectResponse communicationReference=""([^""]*)""")
        If reference.Success Then CommunicationReference = reference.Groups(1).Value
        Callback("OnConnectResponse", invokeId, response)
    End Sub

    Public Overridable Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnDisconnectResponse
        Callback("OnDisconnectResponse", invokeId, response)
    End Sub

    Public Overridable Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnTransactionResponse
        Callback("OnTransactionResponse", invokeId, response)
    End Sub

#Region "IDtm: the device DTM's own work is not played"
    Public Function Config(ByVal userInfo As String) As Boolean Implements IDtm.Config
        Return True
    End Function

    Public Function Environment(ByVal systemTag As String, ByVal container As IFdtContainer) As Boolean Implements IDtm.Environment
        Return True
    End Function

    ''' <summary>
    ''' Gives an empty string, where a device DTM's GetFunctions answers with an XML document of the
    ''' functions it offers.
    ''' </summary>
    Public Function GetFunctions(ByVal operationState As String) As String Implements IDtm.GetFunctions
        Return String.Empty
    End Function

    Public Function InitNew(ByVal deviceType As String) As Boolean Implements IDtm.InitNew
        Return True
    End Function

    Public Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean Implements IDtm.InvokeFunctionRequest
        Return False
    End Function

    Public Function PrepareToDelete() As Boolean Implements IDtm.PrepareToDelete
        Return True
    End Function

    Public Function PrepareToRelease() As Boolean Implements IDtm.PrepareToRelease
        Return True
    End Function

    Public Function PrepareToReleaseCommunication() As Boolean Implements IDtm.PrepareToReleaseCommunication
        Return True
    End Function

    Public Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean Implements IDtm.PrivateDialogEnabled
        Return True
    End Function

    Public Function ReleaseCommunication() As Boolean Implements IDtm.ReleaseCommunication
        Return True
    End Function

    Public Function SetCommunication(ByVal communication As IFdtCommunication) As Boolean Implements IDtm.SetCommunication
        Return True
    End Function

    Public Function SetLanguage(ByVal languageId As Integer) As Boolean Implements IDtm.SetLanguage
        Return True
    End Function
#End Region
End Class
