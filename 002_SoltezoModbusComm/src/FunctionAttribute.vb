''' <summary>
''' How a function is offered in the functions document: 1 enabled or hidden, 0 not.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
Friend Class FunctionAttribute
    Friend Enabled As Byte
    Friend Hidden As Byte
End Class
