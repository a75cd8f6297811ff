''' <summary>
''' The serial line settings (function 1) dialog, as an ActiveX control or the DTM's own application window.
''' Its ProgId is its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("EFEDA835-F0B4-4711-9CDD-AC55B48F7FF0")> _
Public Class SerialParamSetting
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
