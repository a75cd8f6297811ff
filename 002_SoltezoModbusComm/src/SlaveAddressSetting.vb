''' <summary>
''' The station number dialog (function 2): the slave address of a child device, written to the
''' child through its channel's WriteChildAddress. Its ProgId is its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("C73E6074-2578-455b-9D38-8D7D64321C57")> _
Public Class SlaveAddressSetting
    Inherits FunctionDialog

    ''' <summary>
    ''' These are separate delegate types and Shared events for this dialog, so closing handlers for
    ''' the station number dialog do not hear the other dialogs.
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
    ''' "Child" and "SlaveAddress" are not DtmParameter names. This dialog sends the address through
    ''' the channels, not through WriteParameters.
    ''' </summary>
    Private ReadOnly mChild As ComboBox = AddField("Child", "Device", New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList})
    Private ReadOnly mAddress As TextBox = AddField("SlaveAddress", "Station number", New TextBox())

    Protected Overrides Sub ShowSettings()
        ' The device list joins the linked DTM keys of every channel. ChildParameters looks each
        ' key up as a system tag.
        For Each channel As IChannel In CommMain.ChannelList
            AddItems(mChild, channel.LinkedDtmList.Keys)
        Next
        ' The handler is attached before index 0 is chosen, so choosing the first device loads its
        ' address at once. With no devices nothing is selected and the address stays empty.
        AddHandler mChild.SelectedIndexChanged, Sub(sender, e) mAddress.Text = ChildParameters().SlaveAddress.ToString()
        If mChild.Items.Count > 0 Then mChild.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The selected child device DTM's bus parameters.
    ''' </summary>
    Private Function ChildParameters() As DtmParameter
        ' Each GetDtmForSystemTag is paired with ReleaseDtmForSystemTag. The parameters are first
        ' copied into a new DtmParameter, so the returned object no longer needs the child DTM.
        Dim topology As Jigfdt.Fdt100.IFdtTopology = CType(CommMain.FdtContainer, Jigfdt.Fdt100.IFdtTopology)
        Dim dtm As Jigfdt.Fdt100.IDtmParameter = topology.GetDtmForSystemTag(mChild.Text)
        Dim parameters As New DtmParameter()
        parameters.Init(dtm.GetParameters("FDT"))
        topology.ReleaseDtmForSystemTag(mChild.Text)
        Return parameters
    End Function

    Protected Overrides Function WriteSettings() As Boolean
        ' The address is checked first, and a missing selection is checked after. Either failure
        ' returns False before any channel is written.
        Dim address As Integer? = NumberIn(mAddress.Text, ModbusConst.UNITID_OVERGW_MIN, ModbusConst.UNITID_OVERGW_MAX, My.Resources.IncorrectModbusAddress)
        If Not address.HasValue OrElse mChild.SelectedIndex < 0 Then Return False
        ' The child's parameters are read fresh, so the written document keeps its current values
        ' and changes only the address.
        Dim parameters As DtmParameter = ChildParameters()
        parameters.SlaveAddress = CUInt(address.Value)
        ' Each bus section is read, changed and set back. The address is a UInteger in
        ' SlaveAddress but narrowed to a byte inside the USB and TCP sections.
        Dim usb As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB = parameters.UserDefinedBus
        If usb IsNot Nothing Then
            usb.slaveAddress = CByte(address.Value)
            parameters.UserDefinedBus = usb
        End If
        Dim tcp As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP = parameters.UserDefinedBusTCP
        If tcp IsNot Nothing Then
            tcp.slaveAddress = CByte(address.Value)
            parameters.UserDefinedBusTCP = tcp
        End If
        ' The document goes to every channel under the child's system tag.
        For Each channel As IChannel In CommMain.ChannelList
            channel.WriteChildAddress(mChild.Text, parameters.GetXmlDocument())
        Next
        Return True
    End Function

    Friend Overrides Sub RaiseActiveXControlClosing(ByVal args As ApplicationEventArgs)
        RaiseEvent ActiveXControlClosingHandler(args)
    End Sub

    Friend Overrides Sub RaiseApplicationClosed(ByVal args As ApplicationEventArgs)
        RaiseEvent ApplicationClosedHandler(args)
    End Sub

End Class
