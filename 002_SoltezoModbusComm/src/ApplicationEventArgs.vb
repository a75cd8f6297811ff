' Event data carrying an invoke identifier string and an IDtm reference; not visible to COM.
Imports System
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ApplicationEventArgs
  Inherits EventArgs
  Public InvokeId As String
  Public IDtmPtr As Jigfdt.Fdt100.IDtm

End Class
