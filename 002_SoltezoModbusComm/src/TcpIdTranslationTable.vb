' Turns an XML string into an in-memory table of TCP devices by walking an XmlNodeReader by hand.
' TcpIdTranslationTable.Deserialize loads the string and reads forward, handing the shared reader
' to a new TcpDevice object at each TcpDevice element. That object reads its name attribute and
' passes the same reader down to IdRegisters and ScanDevice objects, which pass it on to
' ModbusRegister objects. Each nested Deserialize must be called while the reader sits on its
' start tag. It returns with the reader on that element's end tag, or for empty or attribute-only
' elements on its last attribute, so the caller's next Read resumes in the right place. All values
' are kept as unparsed strings, and child arrays grow by one slot for each element found.
Option Explicit On
Imports System.Xml.Serialization
Imports System.ComponentModel

''' <summary>
''' Root of the table; holds the devices found under the document's root element.
''' </summary>
<System.SerializableAttribute(), _
 System.Runtime.InteropServices.ComVisibleAttribute(False), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.ComponentModel.DesignerCategoryAttribute("code")> _
Friend Class TcpIdTranslationTable
    Private schemasName(,) As String = New String(-1, -1) {}
    ''' <summary>
    ''' Starts as a zero-length array so the first append resizes it to one slot; Deserialize
    ''' appends to whatever is already here, so calling it twice keeps the first call's devices as
    ''' well.
    ''' </summary>
    Private itemsField() As TcpIdTranslationTable_TcpDevice = New TcpIdTranslationTable_TcpDevice(-1) {}

    <System.Xml.Serialization.XmlElementAttribute("Device")> _
    Public Property Items() As TcpIdTranslationTable_TcpDevice()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As TcpIdTranslationTable_TcpDevice())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' A malformed string makes LoadXml throw before any device is appended, leaving Items as it
    ''' was.
    ''' </summary>
    Public Sub Deserialize(ByVal infoXml As String)
        Dim doc As New System.Xml.XmlDocument() 'XmlDocument을 생성합니다. 
        doc.LoadXml(infoXml) 'xml String으로부터 문서를 로드합니다. 
        Dim reader As System.Xml.XmlNodeReader = New System.Xml.XmlNodeReader(doc) 'XmlNodeReader를 생성합니다. 
        ' A freshly created reader is not yet on any node, so this is False and the loop always
        ' starts; the Read in the condition moves it onto the first node.
        Dim isEmptyElement As Boolean = reader.IsEmptyElement
        While ((Not isEmptyElement AndAlso reader.Read))
            If (reader.NodeType = Xml.XmlNodeType.Element) Then
                Dim name As String = reader.LocalName
                Select Case name
                    Case "TcpDevice"
                        Dim item As TcpIdTranslationTable_TcpDevice = New TcpIdTranslationTable_TcpDevice
                        ' Returns with the reader on this device's end tag, or on its last
                        ' attribute if the element was empty, so the next Read continues after the
                        ' device.
                        item.Deserialize(reader)
                        'Add class to the array
                        Array.Resize(Me.itemsField, Me.itemsField.Length + 1)
                        Me.itemsField(Me.itemsField.Length - 1) = item
                End Select
            End If
            ' Stops at the closing root tag, or else when Read returns False at the end of the
            ' document; a TcpDevice end tag never matches, so reading continues with the next
            ' device.
            If ((reader.LocalName = "TcpIdTranslationTable") _
                        AndAlso (reader.NodeType = Xml.XmlNodeType.EndElement)) Then Exit While
        End While
    End Sub
End Class

''' <summary>
''' One TCP device: its name attribute, one IdRegisters group and any number of ScanDevice entries.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class TcpIdTranslationTable_TcpDevice
    Private nameField As String
    Private idRegistersField As TcpIdTranslationTable_IdRegisters
    Private scanDevicesField() As TcpIdTranslationTable_ScanDevice = New TcpIdTranslationTable_ScanDevice(-1) {}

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
         Public Property IdRegisters() As TcpIdTranslationTable_IdRegisters
        Get
            Return Me.idRegistersField
        End Get
        Set(ByVal value As TcpIdTranslationTable_IdRegisters)
            Me.idRegistersField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()> _
         Public Property ScanDevices() As TcpIdTranslationTable_ScanDevice()
        Get
            Return Me.scanDevicesField
        End Get
        Set(ByVal value As TcpIdTranslationTable_ScanDevice())
            Me.scanDevicesField = value
        End Set
    End Property

    ''' <summary>
    ''' Called with the reader on a TcpDevice start tag; reads the name attribute, then child
    ''' elements up to this element's own end tag, skipping other attributes and unknown children.
    ''' </summary>
    Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
        ' The empty flag and the depth must both be captured before moving to attributes: on an
        ' attribute IsEmptyElement is False and Depth is one greater, which would break the empty
        ' test and the end-tag match below.
        Dim isEmptyElement As Boolean = reader.IsEmptyElement
        Dim count As Integer = reader.Depth
        While (reader.MoveToNextAttribute)
            If reader.NodeType = Xml.XmlNodeType.Attribute Then
                Dim attributeName As String = reader.LocalName
                Select Case attributeName
                    Case "name"
                        Me.nameField = reader.Value
                End Select
            End If
        End While
        ' For an empty TcpDevice element the flag is True, no children are read, and the reader
        ' stays on its last attribute; the caller's next Read moves past the element.
        While ((Not isEmptyElement AndAlso reader.Read))
            If (reader.NodeType = Xml.XmlNodeType.Element) Then
                Dim elementName As String = reader.LocalName
                Select Case elementName
                    Case "IdRegisters"
                        Dim item As TcpIdTranslationTable_IdRegisters = New TcpIdTranslationTable_IdRegisters
                        item.Deserialize(reader)
                        ' A later IdRegisters element replaces an earlier one, so only the last is
                        ' kept.
                        Me.idRegistersField = item
                    Case "ScanDevice"
                        Dim item As TcpIdTranslationTable_ScanDevice = New TcpIdTranslationTable_ScanDevice
                        item.Deserialize(reader)
                        'Add class to the array
                        Array.Resize(Me.scanDevicesField, Me.scanDevicesField.Length + 1)
                        Me.scanDevicesField(Me.scanDevicesField.Length - 1) = item
                End Select
            End If
            ' A start tag and its end tag share the same Depth, so comparing with the captured
            ' depth means only this element's own end tag stops the loop.
            If ((reader.LocalName = "TcpDevice") _
            AndAlso ((reader.NodeType = Xml.XmlNodeType.EndElement) _
            AndAlso (count = reader.Depth))) Then Exit While
        End While
    End Sub
End Class

''' <summary>
''' Collects the ModbusRegister children of an IdRegisters element; it reads no attributes of its
''' own.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class TcpIdTranslationTable_IdRegisters
    Private itemsField() As TcpIdTranslationTable_ModbusRegister = New TcpIdTranslationTable_ModbusRegister(-1) {}

    <System.Xml.Serialization.XmlElementAttribute("Device")> _
    Public Property Items() As TcpIdTranslationTable_ModbusRegister()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As TcpIdTranslationTable_ModbusRegister())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Reads from the IdRegisters start tag until its matching end tag at the captured depth; an
    ''' empty IdRegisters element adds nothing.
    ''' </summary>
    Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
        Dim isEmptyElement As Boolean = reader.IsEmptyElement
        Dim count As Integer = reader.Depth
        While ((Not isEmptyElement AndAlso reader.Read))
            If (reader.NodeType = Xml.XmlNodeType.Element) Then
                Dim name As String = reader.LocalName
                Select Case name
                    Case "ModbusRegister"
                        Dim item As TcpIdTranslationTable_ModbusRegister = New TcpIdTranslationTable_ModbusRegister
                        ' The register reads only its attributes, so the reader stays on that
                        ' element and the next Read here moves to the following node.
                        item.Deserialize(reader)
                        'Add class to the array
                        Array.Resize(Me.itemsField, Me.itemsField.Length + 1)
                        Me.itemsField(Me.itemsField.Length - 1) = item
                End Select
            End If
            If ((reader.LocalName = "IdRegisters") _
                        AndAlso ((reader.NodeType = Xml.XmlNodeType.EndElement) _
                        AndAlso (count = reader.Depth))) Then Exit While
        End While
    End Sub
End Class

''' <summary>
''' One register entry whose five attributes are kept exactly as text; nothing here checks that
''' address or count are numeric.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class TcpIdTranslationTable_ModbusRegister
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

    ''' <summary>
    ''' Reads only the attributes of the current element and never calls Read, leaving the reader on
    ''' the last attribute, or on the element if it has none; any child nodes are left for the
    ''' caller's loop. Attributes missing from the XML stay Nothing, and unrecognised ones are
    ''' ignored.
    ''' </summary>
    Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
        Dim isEmptyElement As Boolean = reader.IsEmptyElement
        Dim depth As Integer = reader.Depth
        While (reader.MoveToNextAttribute)
            If reader.NodeType = Xml.XmlNodeType.Attribute Then
                Dim name As String = reader.LocalName
                Select Case name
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
    ''' <summary>
    ''' Copies all five fields; sharing the string instances is enough because .NET strings are
    ''' immutable.
    ''' </summary>
    Friend Function Clone() As TcpIdTranslationTable_ModbusRegister
        Dim obj As New TcpIdTranslationTable_ModbusRegister
        obj.addressField = Me.addressField
        obj.countField = Me.countField
        obj.idField = Me.idField
        obj.idrefField = Me.idrefField
        obj.valueField = Me.valueField
        Return obj
    End Function
End Class

''' <summary>
''' A scan entry with identifying attributes, its own ModbusRegister list and a list of result
''' strings.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class TcpIdTranslationTable_ScanDevice
    Private nameField As String
    Private manufactureIdField As String
    Private deviceTypeIdField As String
    Private subDeviceTypeField As String
    Private cautionField As String
    Private itemsField() As TcpIdTranslationTable_ModbusRegister = New TcpIdTranslationTable_ModbusRegister(-1) {}
    ''' <summary>
    ''' Deserialize never fills this list; it starts empty and changes only through the property or
    ''' in Clone.
    ''' </summary>
    Private resultTcpIpSlaveField As List(Of String) = New List(Of String)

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
    Public Property Items() As TcpIdTranslationTable_ModbusRegister()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As TcpIdTranslationTable_ModbusRegister())
            Me.itemsField = value
        End Set
    End Property
    Public Property resultTcpIpSlave() As List(Of String)
        Get
            Return Me.resultTcpIpSlaveField
        End Get
        Set(ByVal value As List(Of String))
            Me.resultTcpIpSlaveField = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the TcpDevice reader: attributes first, then ModbusRegister children
    ''' appended one slot at a time until this element's end tag at the captured depth.
    ''' </summary>
    Friend Sub Deserialize(ByRef reader As Xml.XmlNodeReader)
        Dim isEmptyElement As Boolean = reader.IsEmptyElement
        Dim count As Integer = reader.Depth
        While (reader.MoveToNextAttribute)
            If reader.NodeType = Xml.XmlNodeType.Attribute Then
                Dim attributeName As String = reader.LocalName
                Select Case attributeName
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
        While ((Not isEmptyElement AndAlso reader.Read))
            If (reader.NodeType = Xml.XmlNodeType.Element) Then
                Dim elementName As String = reader.LocalName
                Select Case elementName
                    Case "ModbusRegister"
                        Dim item As TcpIdTranslationTable_ModbusRegister = New TcpIdTranslationTable_ModbusRegister
                        item.Deserialize(reader)
                        'Add class to the array
                        Array.Resize(Me.itemsField, Me.itemsField.Length + 1)
                        Me.itemsField(Me.itemsField.Length - 1) = item
                End Select
            End If
            If ((reader.LocalName = "ScanDevice") _
            AndAlso ((reader.NodeType = Xml.XmlNodeType.EndElement) _
            AndAlso (count = reader.Depth))) Then Exit While
        End While
    End Sub
    ''' <summary>
    ''' The copy gets a new register array and a new result list, so changing them does not touch
    ''' this instance. For three registers the copy's array is resized from 0 to 3 and each slot
    ''' gets its own register Clone; every entry must be non-Nothing, which holds for arrays built
    ''' by Deserialize.
    ''' </summary>
    Friend Function Clone() As TcpIdTranslationTable_ScanDevice
        Dim obj As New TcpIdTranslationTable_ScanDevice
        obj.deviceTypeIdField = Me.deviceTypeIdField
        Array.Resize(obj.itemsField, Me.itemsField.Length)
        For i As Integer = 0 To Me.itemsField.Length - 1
            obj.itemsField(i) = Me.itemsField(i).Clone
        Next
        obj.resultTcpIpSlaveField.Clear()
        For i As Integer = 0 To Me.resultTcpIpSlaveField.Count - 1
            ' String.Clone returns the same instance typed as Object, and CStr turns it back into
            ' String; only the list itself is new, so adding or removing entries stays separate.
            obj.resultTcpIpSlaveField.Add(CStr(Me.resultTcpIpSlaveField(i).Clone))
        Next
        obj.manufactureIdField = Me.manufactureIdField
        obj.nameField = Me.nameField
        obj.subDeviceTypeField = Me.subDeviceTypeField
        obj.cautionField = Me.cautionField
        Return obj
    End Function
End Class
