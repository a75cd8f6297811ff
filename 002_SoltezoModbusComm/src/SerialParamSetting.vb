''' <summary>
''' The serial line settings dialog (function 1): the port and its parameters, written to the
''' DTM's parameters. Its ProgId is its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("EFEDA835-F0B4-4711-9CDD-AC55B48F7FF0")> _
Public Class SerialParamSetting
    Inherits FunctionDialog

    ''' <summary>
    ''' These delegate types and the Shared events below belong to this class alone. A handler added
    ''' once hears every SerialParamSetting instance, and it hears no other dialog.
    ''' </summary>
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

    ''' <summary>
    ''' WriteSettings keys values by field.Name next to keys taken straight from DtmParameter, so
    ''' the parameter names given here must be the keys the written dictionary uses. The port and
    ''' baud rate boxes keep the default editable style, so text outside their lists can be entered.
    ''' </summary>
    Private ReadOnly mPortName As ComboBox = AddField(DtmParameter.DtmPortName, "Port", New ComboBox())
    Private ReadOnly mBaudrate As ComboBox = AddField(DtmParameter.DtmBaudrate, "Baud rate", AddItems(New ComboBox(), {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"}))
    ''' <summary>
    ''' Parity is kept as a list index. ShowSettings selects the stored number and WriteSettings
    ''' writes the selected index back, so None, Odd and Even are 0, 1 and 2.
    ''' </summary>
    Private ReadOnly mParity As ComboBox = AddField(DtmParameter.DtmParity, "Parity", AddItems(New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, {"None", "Odd", "Even"}))
    Private ReadOnly mDataLength As ComboBox = AddField(DtmParameter.DtmDataLength, "Data length", AddItems(New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, {"7", "8"}))
    Private ReadOnly mStopBit As ComboBox = AddField(DtmParameter.DtmStopBit, "Stop bit", AddItems(New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, {"1", "2"}))
    Private ReadOnly mSilentInterval As TextBox = AddField(DtmParameter.DtmSilentInterval, "Silent interval (ms)", New TextBox())
    Private ReadOnly mResponseTimeout As TextBox = AddField(DtmParameter.DtmResponseTimeout, "Response timeout (ms)", New TextBox())

    Protected Overrides Sub ShowSettings()
        ' The port list is filled from this machine's serial ports each time. The stored name is
        ' then set as text, which the editable box shows even when that port is not listed.
        AddItems(mPortName, System.IO.Ports.SerialPort.GetPortNames())
        mPortName.Text = CStr(CommMain.Parameter.GetValue(DtmParameter.DtmPortName))
        mBaudrate.Text = CommMain.Parameter.GetValue(DtmParameter.DtmBaudrate).ToString()
        ' The stored parity must lie in 0 to 2, the range of the three list entries.
        mParity.SelectedIndex = CInt(CommMain.Parameter.GetValue(DtmParameter.DtmParity))
        mDataLength.Text = CommMain.Parameter.GetValue(DtmParameter.DtmDataLength).ToString()
        mStopBit.Text = CommMain.Parameter.GetValue(DtmParameter.DtmStopBit).ToString()
        mSilentInterval.Text = CommMain.Parameter.GetValue(DtmParameter.DtmSilentInterval).ToString()
        mResponseTimeout.Text = CommMain.Parameter.GetValue(DtmParameter.DtmResponseTimeout).ToString()
    End Sub

    Protected Overrides Function WriteSettings() As Boolean
        Dim numbers As New Dictionary(Of String, Object)
        ' The fields are checked in this order, and the first one ParameterNumber refuses ends the
        ' write with False. For example, a silent interval of "abc" returns here before anything,
        ' port and parity included, reaches WriteParameters.
        For Each field As Control In {mBaudrate, mDataLength, mStopBit, mSilentInterval, mResponseTimeout}
            Dim number As Integer? = ParameterNumber(field.Name, field.Text, String.Format(My.Resources.FailToWriteParameterValue, field.Name, field.Text))
            If Not number.HasValue Then Return False
            ' Numbers are stored as UInteger, the type the DTM's parameters hold, as in 2500UI for
            ' ResponseTimeout.
            numbers(field.Name) = CUInt(number.Value)
        Next
        ' The port name goes in as typed, unchecked. Parity goes in as the selected index.
        numbers(DtmParameter.DtmPortName) = mPortName.Text
        numbers(DtmParameter.DtmParity) = CUInt(mParity.SelectedIndex)
        ' Every value is written in one call, and only after all the checks have passed.
        WriteParameters(numbers)
        Return True
    End Function

    ''' <summary>
    ''' The base class raises this class's Shared events through these overrides, because it cannot
    ''' raise an event declared here itself.
    ''' </summary>
    Friend Overrides Sub RaiseActiveXControlClosing(ByVal args As ApplicationEventArgs)
        RaiseEvent ActiveXControlClosingHandler(args)
    End Sub

    Friend Overrides Sub RaiseApplicationClosed(ByVal args As ApplicationEventArgs)
        RaiseEvent ApplicationClosedHandler(args)
    End Sub

End Class
