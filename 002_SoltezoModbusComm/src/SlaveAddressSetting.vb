''' <summary>
''' The station number (function 2) dialog, as an ActiveX control or the DTM's own application window.
''' Its ProgId is its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("C73E6074-2578-455b-9D38-8D7D64321C57")> _
Public Class SlaveAddressSetting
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
