<System.Serializable(), _
 System.Runtime.InteropServices.ComVisibleAttribute(False), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.ComponentModel.DesignerCategoryAttribute("code")> _
Friend Class UsbIdTranslationTable
	Private schemasName(,) As String = New String(-1, -1) {}

	Private itemsField() As UsbIdTranslationTable_UsbDevice = New UsbIdTranslationTable_UsbDevice(-1) {}

	<System.Xml.Serialization.XmlElementAttribute("Device")> _
	Public Property Items() As UsbIdTranslationTable_UsbDevice()
		Get
			Return Me.itemsField
		End Get
		Set(ByVal value As UsbIdTranslationTable_UsbDevice())
			Me.itemsField = value
		End Set
	End Property

	Public Sub Deserialize(ByVal infoXml As String)

		Dim xmlDoc As New Xml.XmlDocument
		xmlDoc.XmlResolver = Nothing
		xmlDoc.LoadXml(infoXml)


		Dim reader As New Xml.XmlNodeReader(xmlDoc)
		Dim rootEmpty As Boolean = reader.IsEmptyElement
		While Not rootEmpty AndAlso reader.Read
			If reader.NodeType = Xml.XmlNodeType.Element Then
				Select Case reader.LocalName
					Case "UsbDevice"
						Dim item As New UsbIdTranslationTable_UsbDevice
						item.Deserialize(reader)
						ReDim Preserve Me.itemsField(Me.itemsField.Length)
						Me.itemsField(Me.itemsField.Length - 1) = item
				End Select
			End If
			If reader.LocalName = "UsbIdTranslationTable" AndAlso reader.NodeType = Xml.XmlNodeType.EndElement Then
				Exit While
			End If
		End While


	End Sub

End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class UsbIdTranslationTable_UsbDevice

	Private nameField As String

	Private usbIdField As String

	Private usbHeaderField As String

	Private idRegistersField As UsbIdTranslationTable_IdRegisters

	Private scanDevicesField() As UsbIdTranslationTable_ScanDevice = New UsbIdTranslationTable_ScanDevice(-1) {}

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Name() As String
		Get
			Return Me.nameField
		End Get
		Set(ByVal value As String)
			Me.nameField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property UsbId() As String
		Get
			Return Me.usbIdField
		End Get
		Set(ByVal value As String)
			Me.usbIdField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property UsbHeader() As String
		Get
			Return Me.usbHeaderField
		End Get
		Set(ByVal value As String)
			Me.usbHeaderField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property IdRegisters() As UsbIdTranslationTable_IdRegisters
		Get
			Return Me.idRegistersField
		End Get
		Set(ByVal value As UsbIdTranslationTable_IdRegisters)
			Me.idRegistersField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property ScanDevices() As UsbIdTranslationTable_ScanDevice()
		Get
			Return Me.scanDevicesField
		End Get
		Set(ByVal value As UsbIdTranslationTable_ScanDevice())
			Me.scanDevicesField = value
		End Set
	End Property

	Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
		Dim rootEmpty As Boolean = reader.IsEmptyElement
		Dim startDepth As Integer = reader.Depth
		While reader.MoveToNextAttribute
			If reader.NodeType = Xml.XmlNodeType.Attribute Then
				Select Case reader.LocalName
					Case "name"
						Me.nameField = reader.Value
					Case "usbId"
						Me.usbIdField = reader.Value
					Case "usbHeader"
						Me.usbHeaderField = reader.Value
				End Select
			End If
		End While
		While Not rootEmpty AndAlso reader.Read
			If reader.NodeType = Xml.XmlNodeType.Element Then
				Select Case reader.LocalName
					Case "IdRegisters"
						Dim item As New UsbIdTranslationTable_IdRegisters
						item.Deserialize(reader)
						Me.idRegistersField = item
					Case "ScanDevice"
						Dim item As New UsbIdTranslationTable_ScanDevice
						item.Deserialize(reader)
						ReDim Preserve Me.scanDevicesField(Me.scanDevicesField.Length)
						Me.scanDevicesField(Me.scanDevicesField.Length - 1) = item
				End Select
			End If
			If reader.LocalName = "UsbDevice" AndAlso _
			reader.NodeType = Xml.XmlNodeType.EndElement AndAlso _
			startDepth = reader.Depth Then
				Exit While
			End If
		End While
	End Sub
End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class UsbIdTranslationTable_IdRegisters


	Private itemsField() As UsbIdTranslationTable_ModbusRegister = New UsbIdTranslationTable_ModbusRegister(-1) {}

	<System.Xml.Serialization.XmlElementAttribute("Device")> _
	Public Property Items() As UsbIdTranslationTable_ModbusRegister()
		Get
			Return Me.itemsField
		End Get
		Set(ByVal value As UsbIdTranslationTable_ModbusRegister())
			Me.itemsField = value
		End Set
	End Property

	Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
		Dim rootEmpty As Boolean = reader.IsEmptyElement
		Dim startDepth As Integer = reader.Depth
		While Not rootEmpty AndAlso reader.Read
			If reader.NodeType = Xml.XmlNodeType.Element Then
				Select Case reader.LocalName
					Case "ModbusRegister"
						Dim item As New UsbIdTranslationTable_ModbusRegister
						item.Deserialize(reader)
						ReDim Preserve Me.itemsField(Me.itemsField.Length)
						Me.itemsField(Me.itemsField.Length - 1) = item
				End Select
			End If
			If reader.LocalName = "IdRegisters" AndAlso _
			  reader.NodeType = Xml.XmlNodeType.EndElement AndAlso _
			  startDepth = reader.Depth Then
				Exit While
			End If
		End While
	End Sub
End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class UsbIdTranslationTable_ModbusRegister

	Private idField As String

	Private addressField As String

	Private countField As String

	Private idrefField As String

	Private valueField As String

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Id() As String
		Get
			Return Me.idField
		End Get
		Set(ByVal value As String)
			Me.idField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Address() As String
		Get
			Return Me.addressField
		End Get
		Set(ByVal value As String)
			Me.addressField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Count() As String
		Get
			Return Me.countField
		End Get
		Set(ByVal value As String)
			Me.countField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Idref() As String
		Get
			Return Me.idrefField
		End Get
		Set(ByVal value As String)
			Me.idrefField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Value() As String
		Get
			Return Me.valueField
		End Get
		Set(ByVal value As String)
			Me.valueField = value
		End Set
	End Property

	Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
		Dim rootEmpty As Boolean = reader.IsEmptyElement
		Dim startDepth As Integer = reader.Depth
		While reader.MoveToNextAttribute
			If reader.NodeType = Xml.XmlNodeType.Attribute Then
				Select Case reader.LocalName
					Case "id"
						Me.idField = reader.Value
					Case "address"
						Me.addressField = reader.Value
					Case "count"
						Me.countField = reader.Value
					Case "idref"
						Me.idrefField = reader.Value
					Case "value"
						Me.valueField = reader.Value
				End Select
			End If
		End While


	End Sub

	Friend Function Clone() As UsbIdTranslationTable_ModbusRegister

		Dim result As New UsbIdTranslationTable_ModbusRegister

		result.addressField = Me.addressField
		result.countField = Me.countField
		result.idField = Me.idField
		result.idrefField = Me.idrefField
		result.valueField = Me.valueField

		Return result

	End Function

End Class

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class UsbIdTranslationTable_ScanDevice

	Private nameField As String

	Private manufactureIdField As String

	Private deviceTypeIdField As String

	Private subDeviceTypeField As String

	Private cautionField As String

	Private itemsField() As UsbIdTranslationTable_ModbusRegister = New UsbIdTranslationTable_ModbusRegister(-1) {}

	Private resultUsbIdField As String

	Private resultModbusAddressField As Integer

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Name() As String
		Get
			Return Me.nameField
		End Get
		Set(ByVal value As String)
			Me.nameField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property ManufactureId() As String
		Get
			Return Me.manufactureIdField
		End Get
		Set(ByVal value As String)
			Me.manufactureIdField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property DeviceTypeId() As String
		Get
			Return Me.deviceTypeIdField
		End Get
		Set(ByVal value As String)
			Me.deviceTypeIdField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property SubDeviceType() As String
		Get
			Return Me.subDeviceTypeField
		End Get
		Set(ByVal value As String)
			Me.subDeviceTypeField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlAttributeAttribute()> _
	Public Property Caution() As String
		Get
			Return Me.cautionField
		End Get
		Set(ByVal value As String)
			Me.cautionField = value
		End Set
	End Property

	<System.Xml.Serialization.XmlElementAttribute("Device")> _
	Public Property Items() As UsbIdTranslationTable_ModbusRegister()
		Get
			Return Me.itemsField
		End Get
		Set(ByVal value As UsbIdTranslationTable_ModbusRegister())
			Me.itemsField = value
		End Set
	End Property

	Public Property ResultUsbId() As String
		Get
			Return Me.resultUsbIdField
		End Get
		Set(ByVal value As String)
			Me.resultUsbIdField = value
		End Set
	End Property

	Public Property ResultModbusAddress() As Integer
		Get
			Return Me.resultModbusAddressField
		End Get
		Set(ByVal value As Integer)
			Me.resultModbusAddressField = value
		End Set
	End Property

	Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
		Dim rootEmpty As Boolean = reader.IsEmptyElement
		Dim startDepth As Integer = reader.Depth
		While reader.MoveToNextAttribute
			If reader.NodeType = Xml.XmlNodeType.Attribute Then
				Select Case reader.LocalName
					Case "name"
						Me.nameField = reader.Value
					Case "manufactureId"
						Me.manufactureIdField = reader.Value
					Case "deviceTypeId"
						Me.deviceTypeIdField = reader.Value
					Case "subDeviceType"
						Me.subDeviceTypeField = reader.Value
					Case "caution"
						Me.cautionField = reader.Value
				End Select
			End If
		End While
		While Not rootEmpty AndAlso reader.Read
			If reader.NodeType = Xml.XmlNodeType.Element Then
				Select Case reader.LocalName
					Case "ModbusRegister"
						Dim item As New UsbIdTranslationTable_ModbusRegister
						item.Deserialize(reader)
						ReDim Preserve Me.itemsField(Me.itemsField.Length)
						Me.itemsField(Me.itemsField.Length - 1) = item
				End Select
			End If
			If reader.LocalName = "ScanDevice" AndAlso _
			reader.NodeType = Xml.XmlNodeType.EndElement AndAlso _
			startDepth = reader.Depth Then
				Exit While
			End If
		End While

	End Sub

	Friend Function Clone() As UsbIdTranslationTable_ScanDevice

		Dim result As New UsbIdTranslationTable_ScanDevice

		result.deviceTypeIdField = Me.deviceTypeIdField
		ReDim Preserve result.itemsField(Me.itemsField.Length - 1)
		Dim i As Integer
		For i = 0 To Me.itemsField.Length - 1
			result.itemsField(i) = Me.itemsField(i).Clone
		Next
		result.manufactureIdField = Me.manufactureIdField
		result.nameField = Me.nameField
		result.subDeviceTypeField = Me.subDeviceTypeField
		result.cautionField = Me.cautionField

		Return result

	End Function
End Class
