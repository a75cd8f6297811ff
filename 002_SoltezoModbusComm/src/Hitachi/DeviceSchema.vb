Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The FDT XML documents the DTM reads and writes, as classes: XmlSerializer reads and writes
''' them, and BinaryFormatter saves them with a DTM instance. Each document's elements are in the
''' "x-schema:" namespace of its schema file, the FDT data types in FDTDataTypesSchema.xml's.
''' </summary>
Namespace Global.Hitachi.DeviceSchema

    <System.Runtime.InteropServices.ComVisible(False)>
    Public NotInheritable Class XdrSchemaXmlDocument
        ''' <summary>
        ''' Each constant is the "x-schema:" URI of one schema file. XmlSerializer matches elements
        ''' by namespace as well as by name, so an element written under another URI is not read
        ''' into its field and the field keeps its default.
        ''' </summary>
        Friend Const FdtNamespace As String = "x-schema:FDTDataTypesSchema.xml"
        Friend Const ParameterNamespace As String = "x-schema:DTMParameterSchema.xml"
        Friend Const ModbusAddressNamespace As String = "x-schema:HITModbusAddressSchema.xml"
        Friend Const InitNamespace As String = "x-schema:DTMInitSchema.xml"
        Friend Const FunctionCallNamespace As String = "x-schema:DTMFunctionCallSchema.xml"

        ''' <summary>
        ''' The folder of the frame's schema files, ending with its separator.
        ''' </summary>
        Public Shared SchemaPath As String = String.Empty

        ''' <summary>
        ''' Reads xml as T, then replaces the Nothing arrays in the result. A document whose root
        ''' name or namespace does not match T's XmlRoot makes XmlSerializer throw
        ''' InvalidOperationException.
        ''' </summary>
        Friend Shared Function Deserialize(Of T)(ByVal xml As String) As T
            Using reader As New StringReader(xml)
                Dim result As Object = New XmlSerializer(GetType(T)).Deserialize(reader)
                ' The walk runs on the object before the cast, so it starts at the root and
                ' reaches every field below it.
                FillEmptyLists(result)
                Return CType(result, T)
            End Using
        End Function

        ''' <summary>
        ''' XmlSerializer leaves a list with no elements in the document as Nothing; the callers
        ''' walk the lists, so each is made an empty array, through the whole tree.
        ''' </summary>
        Private Shared Sub FillEmptyLists(ByVal item As Object)
            ' The walk stops at Nothing and at any object whose type lies outside this namespace,
            ' such as String, Decimal or UInt32 values. Only the schema classes declared here are
            ' descended into.
            If item Is Nothing OrElse item.GetType().Namespace <> GetType(XdrSchemaXmlDocument).Namespace Then Return
            ' GetFields with no flags gives the public fields, which are the members XmlSerializer
            ' maps in these classes.
            For Each field As Reflection.FieldInfo In item.GetType().GetFields()
                Dim value As Object = field.GetValue(item)
                ' Byte() is excluded, so an absent hexBinary attribute such as usbHeader stays
                ' Nothing instead of becoming an empty array.
                If field.FieldType.IsArray AndAlso value Is Nothing AndAlso field.FieldType <> GetType(Byte()) Then
                    ' The empty array is built from the field's own element type, e.g. a
                    ' Fdt_Range() of length 0 for Ranges, so it fits the field's declared type.
                    field.SetValue(item, Array.CreateInstance(field.FieldType.GetElementType(), 0))
                ElseIf TypeOf value Is Object() Then
                    For Each element As Object In CType(value, Object())
                        FillEmptyLists(element)
                    Next
                Else
                    ' Single nested objects, such as DtmDevice, Value or an Object-typed group
                    ' like GroupInVariant, are walked recursively. Plain values end at the
                    ' namespace check.
                    FillEmptyLists(value)
                End If
            Next
        End Sub
    End Class

#Region "DTMInitSchema"
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class DTMInitSchema
        ''' <summary>
        ''' Stays Nothing until Deserialize has run.
        ''' </summary>
        Public Items As DTMInitSchemaFDT

        Public Sub Deserialize(ByVal xml As String)
            Items = XdrSchemaXmlDocument.Deserialize(Of DTMInitSchemaFDT)(xml)
        End Sub
    End Class

    ''' <summary>
    ''' Only an FDT root in the DTMInitSchema namespace is accepted. Its DtmDeviceType children are
    ''' taken from the FDT data types namespace.
    ''' </summary>
    <Serializable(), XmlRoot("FDT", Namespace:=XdrSchemaXmlDocument.InitNamespace)>
    Public Class DTMInitSchemaFDT
        <XmlElement("DtmDeviceType", Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
        Public DtmDeviceType As Fdt_DtmDeviceType() = New Fdt_DtmDeviceType() {}
    End Class
#End Region

#Region "DTMFunctionCallSchema"
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class DTMFunctionCallSchema
        Public Items As DTMFunctionCallSchemaFDT()

        Public Sub Deserialize(ByVal xml As String)
            ' The single parsed root is wrapped in a one-element array, so Items(0) is the
            ' document.
            Items = New DTMFunctionCallSchemaFDT() {XdrSchemaXmlDocument.Deserialize(Of DTMFunctionCallSchemaFDT)(xml)}
        End Sub
    End Class

    <Serializable(), XmlRoot("FDT", Namespace:=XdrSchemaXmlDocument.FunctionCallNamespace)>
    Public Class DTMFunctionCallSchemaFDT
        <XmlElement("FunctionCall")>
        Public FDTFunctionCall As DTMFunctionCallSchemaFunctionCall() = New DTMFunctionCallSchemaFunctionCall() {}
    End Class

    <Serializable()>
    Public Class DTMFunctionCallSchemaFunctionCall
        <XmlAttribute()> Public functionId As Integer
        ''' <summary>
        ''' By XmlSerializer's Specified convention this becomes True when the functionId attribute
        ''' is read. It stays False when the attribute is absent, and functionId is then 0.
        ''' </summary>
        <XmlIgnore()> Public functionIdSpecified As Boolean
    End Class
#End Region

#Region "DTMParameterSchema"
    ''' <summary>
    ''' A DTM's parameter document: Items(0) is its FDT element. CurrentDeviceType is the device
    ''' type the DTM instance was created as.
    ''' </summary>
    <Serializable(), System.Runtime.InteropServices.ComVisible(False)>
    Public Class DTMParameterSchema
        ''' <summary>
        ''' Callers must call Deserialize first: while Items is empty, both Variables and
        ''' SerializeXdr throw IndexOutOfRangeException.
        ''' </summary>
        Public Items As Object() = New Object() {}
        Public CurrentDeviceType As Fdt_DtmDeviceType

        Public ReadOnly Property Variables As Fdt_DtmVariables
            Get
                ' Gives Nothing when the document has no fdt:DtmVariables element.
                Return CType(Items(0), DTMParameterSchemaFDT).DtmDevice.DtmVariables
            End Get
        End Property

        Public Sub Deserialize(ByVal xml As String)
            Dim fdt As DTMParameterSchemaFDT = XdrSchemaXmlDocument.Deserialize(Of DTMParameterSchemaFDT)(xml)
            Items = New Object() {fdt}
            ' This is the same object as Items(0).DtmDeviceType, so a change made through either
            ' one also appears in what SerializeXdr writes.
            CurrentDeviceType = fdt.DtmDeviceType
        End Sub

        Public Function SerializeXdr() As String
            ' The prefixes fix how the output declares its namespaces: the parameter schema as the
            ' default, the FDT data types as fdt: and the Modbus addresses as mb:.
            Dim names As New XmlSerializerNamespaces()
            names.Add(String.Empty, XdrSchemaXmlDocument.ParameterNamespace)
            names.Add("fdt", XdrSchemaXmlDocument.FdtNamespace)
            names.Add("mb", XdrSchemaXmlDocument.ModbusAddressNamespace)
            Using writer As New StringWriter()
                Dim serializer As New XmlSerializer(GetType(DTMParameterSchemaFDT))
                ' Only Items(0) is written; CurrentDeviceType is not written on its own.
                serializer.Serialize(writer, Items(0), names)
                ' A StringWriter reports UTF-16, so the XML declaration says encoding="utf-16".
                Return writer.ToString()
            End Using
        End Function
    End Class

    <Serializable(), XmlRoot("FDT", Namespace:=XdrSchemaXmlDocument.ParameterNamespace)>
    Public Class DTMParameterSchemaFDT
        <XmlElement(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
        Public DtmDeviceType As Fdt_DtmDeviceType
        ''' <summary>
        ''' XmlSerializer creates objects through the parameterless constructor, so this initializer
        ''' also runs before reading. A document without a DtmDevice element therefore still has an
        ''' empty one.
        ''' </summary>
        Public DtmDevice As New DTMParameterSchemaDtmDevice
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.ParameterNamespace)>
    Public Class DTMParameterSchemaDtmDevice
        ''' <summary>
        ''' Each BusInformation element becomes one array item, with no wrapper element around the
        ''' list.
        ''' </summary>
        <XmlElement("BusInformation")>
        Public BusInformation As DTMParameterSchemaBusInformation() = New DTMParameterSchemaBusInformation() {}
        <XmlElement(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
        Public DtmVariables As Fdt_DtmVariables
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.ParameterNamespace)>
    Public Class DTMParameterSchemaBusInformation
        ''' <summary>
        ''' A choice element: each SlaveAddress or UserDefinedBus child is read, in document order,
        ''' as an object of its mapped type. Readers tell the two kinds apart with TypeOf.
        ''' </summary>
        <XmlElement("SlaveAddress", GetType(DTMParameterSchemaSlaveAddress)),
         XmlElement("UserDefinedBus", GetType(DTMParameterSchemaUserDefinedBus))>
        Public GroupInBusInformation As Object() = New Object() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.ParameterNamespace)>
    Public Class DTMParameterSchemaSlaveAddress
        <XmlAttribute()> Public slaveAddress As UInt32
        ''' <summary>
        ''' Set True only when the slaveAddress attribute is present; otherwise slaveAddress is 0.
        ''' </summary>
        <XmlIgnore()> Public slaveAddressSpecified As Boolean
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.ParameterNamespace)>
    Public Class DTMParameterSchemaUserDefinedBus
        ''' <summary>
        ''' Holds a HITModbusAddressSchemaModbusUSB or a HITModbusAddressSchemaModbusTCP, depending
        ''' on which element the document has; Nothing when it has neither.
        ''' </summary>
        <XmlElement("ModbusUSB", GetType(HITModbusAddressSchemaModbusUSB), Namespace:=XdrSchemaXmlDocument.ModbusAddressNamespace),
         XmlElement("ModbusTCP", GetType(HITModbusAddressSchemaModbusTCP), Namespace:=XdrSchemaXmlDocument.ModbusAddressNamespace)>
        Public GroupInUserDefinedBus As Object
    End Class

    ''' <summary>
    ''' A drive on USB: slaveId is "vid/pid/did", usbHeader the bytes sent before each frame.
    ''' </summary>
    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.ModbusAddressNamespace)>
    Public Class HITModbusAddressSchemaModbusUSB
        <XmlAttribute()> Public slaveId As String
        <XmlAttribute()> Public slaveAddress As Byte
        <XmlIgnore()> Public slaveAddressSpecified As Boolean
        ''' <summary>
        ''' hexBinary writes two hex digits per byte, e.g. the bytes 0x01 and 0xAB become "01AB".
        ''' </summary>
        <XmlAttribute(DataType:="hexBinary")> Public usbHeader As Byte()
    End Class

    ''' <summary>
    ''' A drive on Modbus TCP: slaveAddress is the unit id.
    ''' </summary>
    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.ModbusAddressNamespace)>
    Public Class HITModbusAddressSchemaModbusTCP
        <XmlAttribute()> Public tcpAddress As String
        ''' <summary>
        ''' UInt16, so a port outside 0 to 65535 makes the read fail.
        ''' </summary>
        <XmlAttribute()> Public tcpPort As UInt16
        ''' <summary>
        ''' Byte, so the unit id is limited to 0 to 255.
        ''' </summary>
        <XmlAttribute()> Public slaveAddress As Byte
        <XmlIgnore()> Public slaveAddressSpecified As Boolean
    End Class
#End Region

#Region "FDTDataTypesSchema"
    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_DtmDeviceType
        <XmlAttribute()> Public deviceTypeInformation As String
        <XmlElement("VersionInformation")>
        Public VersionInformation As Fdt_VersionInformation() = New Fdt_VersionInformation() {}
        <XmlElement("BusCategories")>
        Public BusCategories As Fdt_BusCategories() = New Fdt_BusCategories() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_VersionInformation
        <XmlAttribute()> Public name As String
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_BusCategories
        <XmlElement("BusCategory")>
        Public BusCategory As Fdt_BusCategory() = New Fdt_BusCategory() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_BusCategory
        <XmlAttribute()> Public busCategory As String
        <XmlAttribute()> Public busCategoryName As String
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_DtmVariables
        <XmlAttribute()> Public name As String
        ''' <summary>
        ''' Variables and nested variable groups, mixed in document order. Groups can nest to any
        ''' depth, and FillEmptyLists walks every level.
        ''' </summary>
        <XmlElement("DtmVariable", GetType(Fdt_DtmVariable)),
         XmlElement("DtmVariables", GetType(Fdt_DtmVariables))>
        Public GroupInDtmVariables As Object() = New Object() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_DtmVariable
        <XmlAttribute()> Public name As String
        <XmlAttribute()> Public descriptor As String
        <XmlAttribute()> Public statusFlag As String
        Public Value As Fdt_Value
        <XmlElement("Ranges")> Public Ranges As Fdt_Ranges() = New Fdt_Ranges() {}
        <XmlElement("Unit")> Public Unit As Fdt_Unit() = New Fdt_Unit() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_Value
        <XmlAttribute()> Public readAccess As Boolean
        <XmlAttribute()> Public writeAccess As Boolean
        <XmlElement("Variant", GetType(Fdt_Variant))>
        Public GroupInValue As Object
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_Ranges
        <XmlElement("Range")> Public Range As Fdt_Range() = New Fdt_Range() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_Range
        ''' <summary>
        ''' Both bounds exist from construction. Each bound is a list of NumberData elements.
        ''' </summary>
        Public LowerRange As New Fdt_LowerRange
        Public UpperRange As New Fdt_UpperRange
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_LowerRange
        <XmlElement("NumberData", GetType(Fdt_NumberData))>
        Public GroupInLowerRange As Object() = New Object() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_UpperRange
        <XmlElement("NumberData", GetType(Fdt_NumberData))>
        Public GroupInUpperRange As Object() = New Object() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_NumberData
        ''' <summary>
        ''' A Decimal keeps the number exactly as the XML gives it. ToValue and SetValue convert it
        ''' to the variant's dataType.
        ''' </summary>
        <XmlAttribute()> Public number As Decimal
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_StringData
        <XmlAttribute()> Public [string] As String
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_Unit
        <XmlElement("EnumeratorVariable", GetType(Fdt_EnumeratorVariable))>
        Public GroupInUnit As Object() = New Object() {}
    End Class

    ''' <summary>
    ''' An enumeration: the selected entry (Variable) and the entries it may take.
    ''' </summary>
    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_EnumeratorVariable
        Public Variable As New Fdt_EnumeratorSelection
        <XmlElement("EnumeratorEntries")>
        Public EnumeratorEntries As Fdt_EnumeratorEntries() = New Fdt_EnumeratorEntries() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_EnumeratorSelection
        Public EnumeratorEntry As New Fdt_EnumeratorEntry
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_EnumeratorEntries
        <XmlElement("EnumeratorEntry")>
        Public EnumeratorEntry As Fdt_EnumeratorEntry() = New Fdt_EnumeratorEntry() {}
    End Class

    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_EnumeratorEntry
        <XmlAttribute()> Public name As String
        ''' <summary>
        ''' ToValue returns this index for an enumerator, as a UInteger.
        ''' </summary>
        <XmlAttribute()> Public index As UInteger
    End Class

    ''' <summary>
    ''' A typed value. dataType names the .NET type ToValue gives: byte, int, unsigned, float,
    ''' double (held as NumberData), string (StringData) or enumerator (the selected entry's
    ''' index, a UInteger).
    ''' </summary>
    <Serializable(), XmlType(Namespace:=XdrSchemaXmlDocument.FdtNamespace)>
    Public Class Fdt_Variant
        <XmlAttribute()> Public dataType As String
        <XmlAttribute()> Public byteLength As UInt32
        <XmlAttribute()> Public displayFormat As String
        <XmlElement("NumberData", GetType(Fdt_NumberData)),
         XmlElement("StringData", GetType(Fdt_StringData)),
         XmlElement("EnumeratorVariable", GetType(Fdt_EnumeratorVariable))>
        Public GroupInVariant As Object

        ''' <summary>
        ''' The value in its data type, or Nothing when the variant holds none.
        ''' </summary>
        Public Function ToValue() As Object
            If TypeOf GroupInVariant Is Fdt_StringData Then Return CType(GroupInVariant, Fdt_StringData).string
            ' The index is boxed as a UInteger, so ValueEquals matches 3UI but not Integer 3.
            If TypeOf GroupInVariant Is Fdt_EnumeratorVariable Then Return CType(GroupInVariant, Fdt_EnumeratorVariable).Variable.EnumeratorEntry.index
            If TypeOf GroupInVariant Is Fdt_NumberData Then
                Dim number As Decimal = CType(GroupInVariant, Fdt_NumberData).number
                Select Case dataType
                    ' These conversions round to the nearest value, with ties going to the even
                    ' value, and throw OverflowException when out of range. For example, 2.5 as
                    ' int gives 2, while 255.5 as byte rounds to 256 and overflows.
                    Case "byte" : Return CByte(number)
                    Case "int" : Return CInt(number)
                    Case "unsigned" : Return CUInt(number)
                    Case "float" : Return CSng(number)
                    Case "double" : Return CDbl(number)
                End Select
            End If
            ' Also reached for an empty GroupInVariant, for an unknown dataType, and for
            ' NumberData whose dataType is "string" or "enumerator".
            Return Nothing
        End Function

        ''' <summary>
        ''' False when the value does not convert to the data type or, for an enumerator, is not
        ''' the index of one of its entries.
        ''' </summary>
        Public Function SetValue(ByVal value As Object) As Boolean
            Try
                Select Case dataType
                    Case "string"
                        GroupInVariant = New Fdt_StringData With {.string = CStr(value)}
                    Case "enumerator"
                        ' CType throws InvalidCastException when the variant holds no enumerator;
                        ' the Catch turns that into False.
                        Dim enumerator As Fdt_EnumeratorVariable = CType(GroupInVariant, Fdt_EnumeratorVariable)
                        For Each entries As Fdt_EnumeratorEntries In enumerator.EnumeratorEntries
                            For Each entry As Fdt_EnumeratorEntry In entries.EnumeratorEntry
                                ' The value is converted on every comparison. An Integer 2 matches
                                ' index 2, and a negative value throws OverflowException, which
                                ' gives False.
                                If entry.index = CUInt(value) Then
                                    ' A new entry is stored, so the selection never shares an
                                    ' object with the entries list.
                                    enumerator.Variable.EnumeratorEntry = New Fdt_EnumeratorEntry With {.name = entry.name, .index = entry.index}
                                    Return True
                                End If
                            Next
                        Next
                        ' No entry had this index, so the selection is left as it was.
                        Return False
                    Case "byte", "int", "unsigned", "float", "double"
                        ' CDec accepts numbers and numeric strings. With dataType "int", 12.5
                        ' passes the check below as 12, is stored as 12.5, and ToValue later gives
                        ' 12.
                        Dim number As New Fdt_NumberData With {.number = CDec(value)}
                        ' Converting once checks that the number fits the data type.
                        Dim check As New Fdt_Variant With {.dataType = dataType, .GroupInVariant = number}
                        ' The result is thrown away; only an exception matters. For example, 300
                        ' for byte throws before GroupInVariant is replaced, so the old value
                        ' stays.
                        check.ToValue()
                        GroupInVariant = number
                    Case Else
                        ' An unknown dataType changes nothing.
                        Return False
                End Select
                Return True
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return False
            End Try
        End Function

        Public Function ValueEquals(ByVal value As Object) As Boolean
            ' Object.Equals also compares the boxed types. An int variant holding 5 equals Integer
            ' 5, but not Long 5 or Decimal 5.
            Return Object.Equals(ToValue(), value)
        End Function
    End Class
#End Region

End Namespace
