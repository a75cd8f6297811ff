''' <summary>
''' One device DTM's connection through a channel: its address, its callback and the tasks that
''' connect, exchange and disconnect.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class DeviceConnection

    Private mChannel As IChannel
    Private mTraceChannel As IHITInvTraceChannel

    Friend Property DeviceSystemTag As String
    Friend Property SlaveAddress As String
    Friend Property FdtCommunicationEvents As Jigfdt.Fdt100.IFdtCommunicationEvents
    Friend Property MessageHeaderByte As Byte()
    Friend Property ConnectedDtmParameter As DtmParameter
    Friend ReadOnly Property CommunicationReference As String = Guid.NewGuid().ToString()
    Friend ReadOnly Property TransResourceLock As New Threading.AutoResetEvent(True)

    Friend Sub New(ByVal channel As IChannel, ByVal traceChannel As IHITInvTraceChannel)
        mChannel = channel
        mTraceChannel = traceChannel
    End Sub

    Friend Sub Abort()
        Throw New NotSupportedException("Abort")
    End Sub

    Friend Function TransactionForScan(ByVal invokeId As String, ByVal requests As PduData()) As String()
        Throw New NotSupportedException("TransactionForScan")
    End Function

    Friend Sub Connect(ByVal invokeId As String, ByVal args As Object)
        Throw New NotSupportedException("Connect")
    End Sub

    Friend Sub Disconnect(ByVal invokeId As String, ByVal args As Object)
        Throw New NotSupportedException("Disconnect")
    End Sub

    Friend Sub Transaction(ByVal invokeId As String, ByVal args As Object)
        Throw New NotSupportedException("Transaction")
    End Sub

    Friend Sub TransactionPrivate(ByVal invokeId As String, ByVal args As Object)
        Throw New NotSupportedException("TransactionPrivate")
    End Sub

End Class
