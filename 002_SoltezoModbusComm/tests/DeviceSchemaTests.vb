Imports Hitachi.DeviceSchema

''' <summary>
''' The rules the DTM's jobs rest on: the schema classes' reading and writing, DtmParameter's
''' bus information, and the task manager's order.
''' </summary>
Public Class DeviceSchemaTests

    ''' <summary>
    ''' The child's parameter document gives the Modbus slave address twice, once in SlaveAddress
    ''' and once on the USB element, and gives the USB header as hex text; each test below starts
    ''' from it.
    ''' </summary>
    Private Const ChildParameters As String =
        "<FDT xmlns=""x-schema:DTMParameterSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:mb=""x-schema:HITModbusAddressSchema.xml"">" &
        "<DtmDevice><BusInformation><SlaveAddress slaveAddress=""7""/><UserDefinedBus><mb:ModbusUSB slaveId=""1234/5678/SN1"" slaveAddress=""7"" usbHeader=""A55A""/></UserDefinedBus></BusInformation>" &
        "<fdt:DtmVariables name=""Child""/></DtmDevice></FDT>"

    <Fact>
    Public Sub ParameterDocumentReadsAndWritesBusInformation()
        Dim schema As New DTMParameterSchema()
        schema.Deserialize(ChildParameters)
        ' The parsed tree is reached by position: the FDT element is the first item, and its first
        ' BusInformation holds SlaveAddress at index 0 and UserDefinedBus at index 1, in document
        ' order.
        Dim bus As DTMParameterSchemaBusInformation = CType(schema.Items(0), DTMParameterSchemaFDT).DtmDevice.BusInformation(0)
        Dim slave As DTMParameterSchemaSlaveAddress = CType(bus.GroupInBusInformation(0), DTMParameterSchemaSlaveAddress)
        Dim usb As HITModbusAddressSchemaModbusUSB = CType(CType(bus.GroupInBusInformation(1), DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus, HITModbusAddressSchemaModbusUSB)
        ' The Specified flag shows that the optional slaveAddress attribute was present; the value
        ' 7 is only meaningful with it set.
        Assert.True(slave.slaveAddressSpecified)
        Assert.Equal(7UI, slave.slaveAddress)
        Assert.Equal("1234/5678/SN1", usb.slaveId)
        ' The hex text "A55A" is read into two bytes in text order, &HA5 then &H5A.
        Assert.Equal(New Byte() {&HA5, &H5A}, usb.usbHeader)
        ' An empty DtmVariables element gives an empty group, not Nothing.
        Assert.Empty(schema.Variables.GroupInDtmVariables)
        ' The written text is matched exactly, so it depends on SerializeXdr keeping the
        ' attributes in the order read and putting a space before the self-closing slash.
        Dim written As String = schema.SerializeXdr()
        Assert.Contains("<mb:ModbusUSB slaveId=""1234/5678/SN1"" slaveAddress=""7"" usbHeader=""A55A"" />", written)
        Assert.Contains("<SlaveAddress slaveAddress=""7"" />", written)
    End Sub

    <Fact>
    Public Sub UserDefinedBusSetterReplacesTheGroup()
        Dim parameter As New DtmParameter()
        parameter.Init(ChildParameters)
        ' Setting UserDefinedBus puts a new USB group in place of the old one, so the getter
        ' returns the new slaveId and the written document carries slaveAddress 9.
        parameter.UserDefinedBus = New HITModbusAddressSchemaModbusUSB With {.slaveId = "1/2/3", .slaveAddress = 9, .slaveAddressSpecified = True}
        Assert.Equal("1/2/3", parameter.UserDefinedBus.slaveId)
        Assert.Contains("slaveAddress=""9""", parameter.GetXmlDocument())
        Dim tcp As New DtmParameter()
        ' The USB element is swapped for a ModbusTCP one, so this parameter's user-defined bus is
        ' the TCP kind.
        tcp.Init(ChildParameters.Replace("<mb:ModbusUSB slaveId=""1234/5678/SN1"" slaveAddress=""7"" usbHeader=""A55A""/>", "<mb:ModbusTCP tcpAddress=""127.0.0.1"" tcpPort=""502"" slaveAddress=""1""/>"))
        tcp.UserDefinedBusTCP = New HITModbusAddressSchemaModbusTCP With {.tcpAddress = "127.0.0.2", .tcpPort = 1502}
        Assert.Equal(1502US, tcp.UserDefinedBusTCP.tcpPort)
        ' With a TCP group in place, the USB getter gives Nothing rather than a converted object.
        Assert.Null(tcp.UserDefinedBus)
    End Sub

    <Fact>
    Public Sub VariantKeepsItsValueWhenANewOneDoesNotFit()
        Dim number As New Fdt_Variant With {.dataType = "byte", .GroupInVariant = New Fdt_NumberData With {.number = 5}}
        ' 300 is too large for a byte, so SetValue returns False and the stored 5 is kept.
        Assert.False(number.SetValue(300))
        ' ToValue converts the stored number to the dataType, which is a Byte here, so it compares
        ' equal only to CByte(5).
        Assert.Equal(CObj(CByte(5)), number.ToValue())
        Assert.True(number.SetValue(200))
        Assert.True(number.ValueEquals(CByte(200)))
        ' The two entries have indices 0 and 1, so the enumerator below accepts only those
        ' indices.
        Dim entries As New Fdt_EnumeratorEntries With {.EnumeratorEntry = {New Fdt_EnumeratorEntry With {.name = "Off", .index = 0}, New Fdt_EnumeratorEntry With {.name = "On", .index = 1}}}
        Dim enumerator As New Fdt_Variant With {.dataType = "enumerator", .GroupInVariant = New Fdt_EnumeratorVariable With {.EnumeratorEntries = {entries}}}
        ' Index 2 matches no entry and is refused; index 1 selects the entry named "On" as the
        ' variable.
        Assert.False(enumerator.SetValue(2UI))
        Assert.True(enumerator.SetValue(1UI))
        Assert.Equal("On", CType(enumerator.GroupInVariant, Fdt_EnumeratorVariable).Variable.EnumeratorEntry.name)
        ' A "date" variant with no data group refuses a string.
        Assert.False(New Fdt_Variant With {.dataType = "date"}.SetValue("x"))
    End Sub

    <Fact>
    Public Sub TasksRunInTheOrderTheyStarted()
        ' Nothing is all the manager's constructor needs for these tasks.
        Dim manager As New AsyncronousProcessManager(Nothing)
        Dim order As New List(Of String)
        Dim finished As New Threading.ManualResetEvent(False)
        For Each name As String In {"first", "second", "third"}
            Dim task As New SingleTask(name)
            task.Argument = name
            ' Each strategy sleeps 20 ms, so a manager that ran the tasks at once could finish
            ' them out of order. The list is locked because a strategy may run on another thread
            ' than the test.
            task.StrategyDelegate = Sub(invokeId, args)
                                        Threading.Thread.Sleep(20)
                                        SyncLock order
                                            order.Add(invokeId & ":" & CStr(args))
                                        End SyncLock
                                    End Sub
            ' The first task's strategy throws. The manager must carry on with the next task, and
            ' the failed task adds nothing to the list.
            If name = "first" Then task.StrategyDelegate = Sub(invokeId, args) Throw New InvalidOperationException()
            ' Only the third task signals. Because tasks run in start order, its callback also
            ' means the second task has finished.
            If name = "third" Then task.CallbackDelegate = Sub(invokeId, args) finished.Set()
            manager.Start("id-" & name, task)
        Next
        ' QueueCount is read straight after the starts. The 20 ms sleeps keep at least one task
        ' waiting at that point.
        Assert.True(manager.QueueCount > 0)
        Assert.True(finished.WaitOne(5000))
        ' Each entry is the invoke id, then ":", then the argument. The thrown first task is
        ' missing from the list.
        Assert.Equal({"id-second:second", "id-third:third"}, order)
    End Sub

End Class
