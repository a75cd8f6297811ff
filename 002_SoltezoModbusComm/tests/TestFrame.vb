Imports Jigfdt.Fdt100

''' <summary>
''' Plays the frame for the tests: the stand-in frame as the container handed to the DTM,
''' recording each callback instead of printing it.
''' </summary>
Public Class TestFrame
    Inherits Frame.Frame

    Public ReadOnly Calls As New List(Of String)
    Public ReadOnly Events As New Concurrent.BlockingCollection(Of String)

    Protected Overrides Sub Callback(ByVal name As String, ByVal ParamArray args() As Object)
        Dim text As String = String.Join("|", New Object() {name}.Concat(args))
        SyncLock Calls
            Calls.Add(text)
        End SyncLock
        Events.Add(text)
    End Sub

    ''' <summary>
    ''' The tests host the ActiveX controls themselves, so no window of the frame's is closed.
    ''' </summary>
    Public Overrides Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean
        Callback("CloseActiveXControlRequest", invokeId)
        Return True
    End Function

    ''' <summary>
    ''' The next callback whose text starts with prefix, skipping others; fails after 10 s.
    ''' </summary>
    Public Function WaitFor(ByVal prefix As String) As String
        Dim item As String = Nothing
        Do
            Assert.True(Events.TryTake(item, 10000), "no " & prefix)
        Loop Until item.StartsWith(prefix)
        Return item
    End Function

    Public Function Called(ByVal prefix As String) As String
        SyncLock Calls
            Return Calls.FirstOrDefault(Function(c) c.StartsWith(prefix))
        End SyncLock
    End Function

    ''' <summary>
    ''' A new DTM as the frame makes one: created, given the container, and initialized as the
    ''' device type of the information document at this position (1 USB, 2 serial, 3 TCP).
    ''' </summary>
    Friend Function NewDtm(ByVal deviceType As Integer) As CommMainImpl
        Dim dtm As New CommMainImpl()
        dtm.Environment("DTM1", Me)
        If deviceType > 0 Then Assert.True(dtm.InitNew1(Frame.Frame.DeviceType(dtm, deviceType)))
        Return dtm
    End Function
End Class

''' <summary>
''' The frame's child device DTM, keeping what arrives through its
''' IFdtCommunicationEvents.
''' </summary>
Public Class TestChild
    Inherits Frame.ChildDtm

    Public ReadOnly Responses As New Concurrent.BlockingCollection(Of String)

    ''' <summary>
    ''' A child at an address as the frame gives it: "usb", slave id, address, USB header, or
    ''' "tcp", host, port, unit id.
    ''' </summary>
    Public Sub New(ByVal systemTag As String, ByVal ParamArray address() As String)
        MyBase.New(systemTag, address)
    End Sub

    ''' <summary>
    ''' The request sent through the channel as a transaction of this child's, and its response.
    ''' </summary>
    Public Function Transact(ByVal channel As IFdtCommunication, ByVal request As String) As String
        Assert.True(channel.TransactionRequest("t", RequestFrame(request)))
        Return Take()
    End Function

    ''' <summary>
    ''' The next response the child receives; fails after 10 s.
    ''' </summary>
    Public Function Take() As String
        Dim response As String = Nothing
        Assert.True(Responses.TryTake(response, 10000), "no response for " & SystemTag)
        Return response
    End Function

    Public Overrides Sub OnAbort(ByVal communicationReference As String)
        Responses.Add("OnAbort|" & communicationReference)
    End Sub

    Public Overrides Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String)
        Dim reference As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(response, "communicationReference=""([^""]*)""")
        If reference.Success Then CommunicationReference = reference.Groups(1).Value
        Responses.Add(response)
    End Sub

    Public Overrides Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String)
        Responses.Add(response)
    End Sub

    Public Overrides Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String)
        Responses.Add(response)
    End Sub
End Class
