''' <summary>
''' Runs the DTM's tasks one after another, in the order they were started, on a worker thread of
''' its own, so the frame's calls return at once. A task that throws is traced and the next one
''' runs.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class AsyncronousProcessManager

    Private mCommMainImpl As CommMainImpl
    Private mQueue As New Queue(Of KeyValuePair(Of String, SingleTask))
    Private mWorker As Threading.Thread

    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
    End Sub

    ''' <summary>
    ''' The tasks started and not yet finished, the running one included.
    ''' </summary>
    Friend ReadOnly Property QueueCount() As Integer
        Get
            SyncLock mQueue
                Return mQueue.Count
            End SyncLock
        End Get
    End Property

    Friend Sub Start(ByVal invokeId As String, ByVal task As SingleTask)
        SyncLock mQueue
            mQueue.Enqueue(New KeyValuePair(Of String, SingleTask)(invokeId, task))
            If mWorker Is Nothing Then
                mWorker = New Threading.Thread(AddressOf Work)
                mWorker.IsBackground = True
                mWorker.Name = "AsyncronousProcessManager"
                mWorker.Start()
            End If
        End SyncLock
    End Sub

    Private Sub Work()
        Do
            Dim item As KeyValuePair(Of String, SingleTask)
            SyncLock mQueue
                If mQueue.Count = 0 Then
                    mWorker = Nothing
                    Exit Sub
                End If
                item = mQueue.Peek()
            End SyncLock
            Try
                item.Value.StrategyDelegate.Invoke(item.Key, item.Value.Argument)
                If item.Value.CallbackDelegate IsNot Nothing Then
                    item.Value.CallbackDelegate.Invoke(item.Key, item.Value.Argument)
                End If
            Catch ex As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, item.Value.Name & ": " & ex.Message & vbCr & ex.StackTrace)
            End Try
            SyncLock mQueue
                mQueue.Dequeue()
            End SyncLock
        Loop
    End Sub

End Class
