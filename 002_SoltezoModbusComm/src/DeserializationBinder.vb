' Serialization binder that resolves each requested type from its assembly name and type name.
Imports System.Runtime.Serialization

<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class DeserializationBinder
  Inherits SerializationBinder
  Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
    ' Joins the names as "TypeName, AssemblyName"; Type.GetType returns Nothing if the type cannot
    ' be resolved.
    Return Type.GetType(String.Format("{0}, {1}", typeName, assemblyName))
  End Function
End Class
