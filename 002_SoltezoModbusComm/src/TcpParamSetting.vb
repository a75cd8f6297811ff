''' <summary>
''' The TCP settings (function 4) dialog, as an ActiveX control or the DTM's own application window.
''' Its ProgId is its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("F39E36D6-2FDB-4250-A096-206FE9FF0529")> _
Public Class TcpParamSetting
    Inherits UserControl

    Public Delegate Sub ActiveXControlClosingDelegate(ByVal args As ApplicationEventArgs)
    Public Delegate Sub ApplicationClosedDelegate(ByVal args As ApplicationEventArgs)

    ''' <summary>
    ''' Raised when the control asks its frame to close it.
    ''' </summary>
    Public Shared Event ActiveXControlClosingHandler As ActiveXControlClosingDelegate
    ''' <summary>
    ''' Raised when the dialog, opened as an application window, has closed.
    ''' </summary>
    Public Shared Event ApplicationClosedHandler As ApplicationClosedDelegate

End Class
