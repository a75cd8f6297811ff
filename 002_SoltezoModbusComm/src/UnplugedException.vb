''' <summary>
''' The USB device went away while it was in use.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class UnplugedException
    Inherits Exception

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
