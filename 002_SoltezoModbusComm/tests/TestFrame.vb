Imports Jigfdt.Fdt100

''' <summary>
''' Plays the frame for the tests: the container handed to the DTM, recording each callback.
''' </summary>
Public Class TestFrame
    Implements IFdtContainer, IDtmEvents, IFdtActiveX, IFdtTopology

    Public ReadOnly Calls As New List(Of String)
    Public LockGranted As Boolean = True

    Private Sub Record(ByVal ParamArray parts() As Object)
        SyncLock Calls
            Calls.Add(String.Join("|", parts))
        End SyncLock
    End Sub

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
        If deviceType > 0 Then Assert.True(dtm.InitNew1(DeviceTypeDocument(dtm, deviceType)))
        Return dtm
    End Function

    Public Shared Function DeviceTypeDocument(ByVal dtm As IDtmInformation, ByVal number As Integer) As String
        Dim info As New Xml.XmlDocument()
        info.LoadXml(dtm.GetInformation())
        Dim types As Xml.XmlNodeList = info.GetElementsByTagName("DtmDeviceType", "x-schema:FDTDataTypesSchema.xml")
        Return "<FDT xmlns=""x-schema:DTMInitSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" & types(number - 1).OuterXml & "</FDT>"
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
        Return Nothing
    End Function

    Public Function ReleaseDtmForSystemTag(ByVal systemTag As String) As Boolean Implements IFdtTopology.ReleaseDtmForSystemTag
        Record("ReleaseDtmForSystemTag", systemTag)
        Return True
    End Function

    Public Function GetParentNodes(ByVal systemTag As String) As String Implements IFdtTopology.GetParentNodes
        Return "<FDT xmlns=""x-schema:DTMSystemTagListSchema.xml""><DtmParentList/></FDT>"
    End Function
End Class
