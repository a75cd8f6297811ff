''' <summary>
''' The TCP settings dialog (function 4): the drive's IP address, the timeouts, keep-alive and the
''' scan range, which an adapter of this machine offers. Its ProgId is its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("F39E36D6-2FDB-4250-A096-206FE9FF0529")> _
Public Class TcpParamSetting
    Inherits FunctionDialog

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
    ''' mAdapters is filled by ShowSettings. Adapter i in this list is item i+1 in mAdapter, because
    ''' item 0 is the unspecified entry.
    ''' </summary>
    Private ReadOnly mAdapters As New List(Of NICItem)
    Private ReadOnly mAdapter As ComboBox = AddField("Adapter", "Adapter", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList})
    ''' <summary>
    ''' The subnet is shown in a Label, so it is displayed only and never part of the written
    ''' values.
    ''' </summary>
    Private ReadOnly mSubnet As Label = AddField("Subnet", My.Resources.Subnetmask, New Label())
    Private ReadOnly mIpAddress As TextBox = AddField(DtmParameter.DtmIpAddressName, "IP address", New TextBox())
    Private ReadOnly mConnectTimeout As TextBox = AddField(DtmParameter.DtmConnectTimeoutName, "Connect timeout (s)", New TextBox())
    Private ReadOnly mSendTimeout As TextBox = AddField(DtmParameter.DtmSendTimeoutName, "Send timeout (s)", New TextBox())
    Private ReadOnly mRecvTimeout As TextBox = AddField(DtmParameter.DtmRecvTimeoutName, "Receive timeout (s)", New TextBox())
    Private ReadOnly mKeepAliveEnable As ComboBox = AddField(DtmParameter.DtmKeepAliveEnableName, "Keep alive", AddItems(New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}, {My.Resources.DisableText, My.Resources.EnableText}))
    Private ReadOnly mKeepAliveInterval As TextBox = AddField(DtmParameter.DtmKeepAliveIntervalName, "Keep alive interval (min)", New TextBox())
    Private ReadOnly mScanStartIP As TextBox = AddField(DtmParameter.DtmScanStartIPName, "Scan from", New TextBox())
    Private ReadOnly mScanEndIP As TextBox = AddField(DtmParameter.DtmScanEndIPName, "Scan to", New TextBox())

    Protected Overrides Sub ShowSettings()
        ' The stored values fill the fields before the adapter is chosen, and choosing index 0
        ' makes ShowScanRange return early. The stored scan range therefore stays until the user
        ' picks a real adapter, which overwrites it.
        IpNetworkProps.GetNICListByNetworkInterface(mAdapters)
        mAdapter.Items.Add(My.Resources.UnspecifiedIP)
        ' Each adapter is listed as its name followed by its address in brackets, in the same
        ' order as mAdapters.
        AddItems(mAdapter, mAdapters.Select(Function(nic) nic.Nic & " (" & nic.IPAddress & ")"))
        AddHandler mAdapter.SelectedIndexChanged, AddressOf ShowScanRange
        mIpAddress.Text = CStr(CommMain.Parameter.GetValue(DtmParameter.DtmIpAddressName))
        mConnectTimeout.Text = CommMain.Parameter.GetValue(DtmParameter.DtmConnectTimeoutName).ToString()
        mSendTimeout.Text = CommMain.Parameter.GetValue(DtmParameter.DtmSendTimeoutName).ToString()
        mRecvTimeout.Text = CommMain.Parameter.GetValue(DtmParameter.DtmRecvTimeoutName).ToString()
        ' Keep alive is stored as an index: 0 is the disable text, 1 the enable text.
        mKeepAliveEnable.SelectedIndex = CInt(CommMain.Parameter.GetValue(DtmParameter.DtmKeepAliveEnableName))
        mKeepAliveInterval.Text = CommMain.Parameter.GetValue(DtmParameter.DtmKeepAliveIntervalName).ToString()
        mScanStartIP.Text = CStr(CommMain.Parameter.GetValue(DtmParameter.DtmScanStartIPName))
        mScanEndIP.Text = CStr(CommMain.Parameter.GetValue(DtmParameter.DtmScanEndIPName))
        mAdapter.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' An adapter offers the range of its subnet to scan. An IPv4 range is kept within the
    ''' adapter's last octet: the addresses beyond are not scanned.
    ''' </summary>
    Private Sub ShowScanRange(ByVal sender As Object, ByVal e As EventArgs)
        ' Any message from an earlier selection is cleared before the new adapter is examined.
        ShowMessage(String.Empty)
        If mAdapter.SelectedIndex <= 0 Then
            mSubnet.Text = String.Empty
            Return
        End If
        ' The minus one skips the unspecified entry, so list index 3 reads mAdapters(2).
        Dim nic As NICItem = mAdapters(mAdapter.SelectedIndex - 1)
        mSubnet.Text = nic.Subnet
        ' An adapter whose address equals its subnet gets an error message. Its scan fields keep
        ' their earlier text.
        If nic.IPAddress = nic.Subnet Then
            ShowMessage(My.Resources.CommunicationEnvironmentError)
            Return
        End If
        Dim first As String = Nothing, last As String = Nothing
        ' When CalcScanRange fails, the scan fields are left as they were.
        If Not IpNetworkProps.CalcScanRange(nic, first, last) Then Return
        If nic.Type = IpType.IPv4 AndAlso first.Substring(0, first.LastIndexOf("."c)) <> last.Substring(0, last.LastIndexOf("."c)) Then
            ShowMessage(My.Resources.MessageBoxIPScanOverRange)
            last = first.Substring(0, first.LastIndexOf("."c)) & ".255"
        End If
        mScanStartIP.Text = first
        mScanEndIP.Text = last
    End Sub

    Protected Overrides Function WriteSettings() As Boolean
        Dim values As New Dictionary(Of String, Object)
        ' Each timeout must lie between 1 and 30 seconds. The first one out of range returns False
        ' with nothing written.
        For Each field As TextBox In {mConnectTimeout, mSendTimeout, mRecvTimeout}
            Dim timeout As Integer? = NumberIn(field.Text, 1, 30, My.Resources.TimeoutRangeErrorMessage)
            If Not timeout.HasValue Then Return False
            values(field.Name) = CUInt(timeout.Value)
        Next
        ' The keep alive interval must lie between 2 and 100 minutes, and it is checked even while
        ' keep alive is disabled.
        Dim interval As Integer? = NumberIn(mKeepAliveInterval.Text, 2, 100, My.Resources.IntervalRangeErrorMessage)
        If Not interval.HasValue Then Return False
        values(mKeepAliveInterval.Name) = CUInt(interval.Value)
        ' Only the Invalid result is refused, so any address type passes. The start and end are
        ' not compared with each other.
        For Each field As TextBox In {mIpAddress, mScanStartIP, mScanEndIP}
            If IpNetworkProps.IsValidIpAddr(field.Text) = IpType.Invalid Then
                ShowMessage(String.Format(My.Resources.FailToWriteParameterValue, field.Name, field.Text))
                Return False
            End If
            values(field.Name) = field.Text
        Next
        values(mKeepAliveEnable.Name) = CUInt(mKeepAliveEnable.SelectedIndex)
        ' One call writes every value, and only after the number and address checks have all
        ' passed.
        WriteParameters(values)
        Return True
    End Function

    ''' <summary>
    ''' These overrides let the base class raise this dialog's Shared events, which any instance's
    ''' handlers share.
    ''' </summary>
    Friend Overrides Sub RaiseActiveXControlClosing(ByVal args As ApplicationEventArgs)
        RaiseEvent ActiveXControlClosingHandler(args)
    End Sub

    Friend Overrides Sub RaiseApplicationClosed(ByVal args As ApplicationEventArgs)
        RaiseEvent ApplicationClosedHandler(args)
    End Sub

End Class
