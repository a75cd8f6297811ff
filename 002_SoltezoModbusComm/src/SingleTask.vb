''' <summary>
''' One piece of work for the AsyncronousProcessManager: StrategyDelegate runs with the invoke id
''' it was started under and Argument, then CallbackDelegate, if set, with the same two.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class SingleTask

    Friend Delegate Sub TaskDelegate(ByVal invokeId As String, ByVal args As Object)

    Private mName As String
    Friend ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Friend Property Argument As Object
    Friend Property StrategyDelegate As TaskDelegate
    Friend Property CallbackDelegate As TaskDelegate

    Friend Sub New(ByVal name As String)
        mName = name
    End Sub

End Class
