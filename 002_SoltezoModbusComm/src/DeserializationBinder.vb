Imports System.Runtime.Serialization

<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class DeserializationBinder
  Inherits SerializationBinder
  Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
    Dim type1 As Type = Nothing
    ' Assembly-qualified lookup; Type.GetType returns Nothing, not an exception, when resolution
    ' fails.
    type1 = Type.GetType(String.Format("{0}, {1}", typeName, assemblyName))
    Return type1
  End Function
End Class
