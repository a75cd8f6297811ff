Imports Jigfdt.Fdt100

''' <summary>
''' Plays the frame for the tests: the container handed to the DTM, recording each callback.
''' </summary>
Public Class TestFrame
    Implements IFdtContainer, IDtmEvents, IFdtActiveX, IFdtTopology

    Public ReadOnly Calls As New List(Of String)
    Public LockGranted As Boolean = True
    Public ReadOnly Children As New Dictionary(Of String, TestChild)
    Public ReadOnly Events As New Concurrent.BlockingCollection(Of String)

    Private Sub Record(ByVal ParamArray parts() As Object)
        SyncLock Calls
            Calls.Add(String.Join("|", parts))
        End SyncLock
        Events.Add(String.Join("|", parts))
    End Sub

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

    Public Function GetXmlSchemaPath() As String Implements IFdtContainer.GetXmlSchemaPath
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Public Function LockDataSet(ByVal systemTag As String) As Boolean Implements IFdtContainer.LockDataSet
        Record("LockDataSet", systemTag)
        Return LockGranted
    End Function

    Public Function UnlockDataSet(ByVal systemTag As String) As Boolean Implements IFdtContainer.UnlockDataSet
        Record("UnlockDataSet", systemTag)
        Return True
    End Function

    Public Function SaveRequest(ByVal systemTag As String) As Boolean Implements IFdtContainer.SaveRequest
        Record("SaveRequest", systemTag)
        Return True
    End Function

    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements IDtmEvents.OnApplicationClosed
        Record("OnApplicationClosed", invokeId)
    End Sub

    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToRelease
        Record("OnPreparedToRelease", systemTag)
    End Sub

    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements IDtmEvents.OnOnlineStateChanged
        Record("OnOnlineStateChanged", systemTag, onlineState)
    End Sub

    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToReleaseCommunication
        Record("OnPreparedToReleaseCommunication", systemTag)
    End Sub

    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements IDtmEvents.OnErrorMessage
        Record("OnErrorMessage", systemTag, errorMessage)
    End Sub

    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements IDtmEvents.OnProgress
        Record("OnProgress", systemTag, title, percent, show)
    End Sub

    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements IDtmEvents.OnScanResponse
        Record("OnScanResponse", invokeId, response)
    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements IDtmEvents.OnParameterChanged
        Record("OnParameterChanged", systemTag, parameter)
    End Sub

    Public Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean Implements IFdtActiveX.CloseActiveXControlRequest
        Record("CloseActiveXControlRequest", invokeId)
        Return True
    End Function

    Public Function GetDtmForSystemTag(ByVal systemTag As String) As Object Implements IFdtTopology.GetDtmForSystemTag
        Record("GetDtmForSystemTag", systemTag)
        Return Children(systemTag)
    End Function

    Public Function ReleaseDtmForSystemTag(ByVal systemTag As String) As Boolean Implements IFdtTopology.ReleaseDtmForSystemTag
        Record("ReleaseDtmForSystemTag", systemTag)
        Return True
    End Function

    Public Function GetParentNodes(ByVal systemTag As String) As String Implements IFdtTopology.GetParentNodes
        Return "<FDT xmlns=""x-schema:DTMSystemTagListSchema.xml""><DtmParentList>" & If(Children.ContainsKey(systemTag), "<DtmSystemTagList><DtmSystemTag systemTag=""DTM1""/></DtmSystemTagList>", "") & "</DtmParentList></FDT>"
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
