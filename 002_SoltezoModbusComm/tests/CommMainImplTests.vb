Imports System.IO
Imports Jigfdt.Fdt100

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' CommMainImpl's own jobs, called as the frame calls them.
''' </summary>
Public Class CommMainImplTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own TestFrame. The
    ''' assembly attribute also runs the tests one after another.
    ''' </summary>
    Private ReadOnly mFrame As New TestFrame()

    ''' <summary>
    ''' An empty functionId gives a FunctionCall element without an id attribute, which the ActiveX
    ''' lookups answer with Nothing.
    ''' </summary>
    Private Shared Function FunctionCall(ByVal functionId As String) As String
        Return "<FDT xmlns=""x-schema:DTMFunctionCallSchema.xml""><FunctionCall " & functionId & "/></FDT>"
    End Function

    ''' <summary>
    ''' The DTM's parameter document with one variable's value (and, given, its data type)
    ''' changed, as the frame's parameter editor sends it back.
    ''' </summary>
    Friend Shared Function ChangedParameters(ByVal dtm As IDtmParameter, ByVal name As String, ByVal value As String, Optional ByVal dataType As String = Nothing) As String
        ' The DTM's current document is loaded, and the variable is found by name under the fdt
        ' namespace prefix. The Variant's first child decides which attribute receives the value.
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(dtm.GetParameters(""))
        Dim ns As New Xml.XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("fdt", "x-schema:FDTDataTypesSchema.xml")
        Dim valueElement As Xml.XmlElement = CType(doc.SelectSingleNode("//fdt:DtmVariable[@name='" & name & "']/fdt:Value/fdt:Variant", ns), Xml.XmlElement)
        ' A given dataType replaces the Variant's own, so the value-type mismatch check can be
        ' exercised.
        If dataType IsNot Nothing Then valueElement.SetAttribute("dataType", dataType)
        Dim data As Xml.XmlElement = CType(valueElement.FirstChild, Xml.XmlElement)
        Select Case data.LocalName
            Case "NumberData" : data.SetAttribute("number", value)
            Case "StringData" : data.SetAttribute("string", value)
            ' An enumerator is changed through its entry's index attribute, which is how Parity is
            ' set to 2 or 7 below.
            Case "EnumeratorVariable" : CType(data.SelectSingleNode("fdt:Variable/fdt:EnumeratorEntry", ns), Xml.XmlElement).SetAttribute("index", value)
        End Select
        Return doc.OuterXml
    End Function

    <Fact>
    Public Sub InformationNamesProductVersionAndThreeDeviceTypes()
        ' The information names the product and the assembly's version, and lists all three
        ' protocol ids.
        Dim info As String = mFrame.NewDtm(0).GetInformation()
        Assert.Contains("name=""SoltezoModbusComm""", info)
        Assert.Contains("version=""" & GetType(CommMainImpl).Assembly.GetName().Version.ToString() & """", info)
        Assert.Contains(CommMainImpl.ModbusUSBUuid, info)
        Assert.Contains(CommMainImpl.ModbusSLUuid, info)
        Assert.Contains(CommMainImpl.ModbusTCPUuid, info)
    End Sub

    <Theory>
    <InlineData(1, "DTM1/CH.USB", "USB device address")>
    <InlineData(2, Nothing, "RS485 device address")>
    <InlineData(3, "DTM1/CH.TCP", "TCP device address")>
    Public Sub InitNewOpensTheChannelOfTheBusCategory(ByVal deviceType As Integer, ByVal path As String, ByVal information As String)
        ' Types 1 and 3 give the fixed USB and TCP channel paths. Type 2 gives one serial channel
        ' named after the stored port.
        Dim dtm As CommMainImpl = mFrame.NewDtm(deviceType)
        Dim channels As New List(Of String)
        For Each channel As IFdtChannel In dtm.GetChannels()
            channels.Add(channel.GetChannelPath())
        Next
        ' The serial line's channel is named after the port PortName gives.
        Assert.Equal({If(path, "DTM1/" & CStr(dtm.Parameter.GetValue("PortName")))}, channels)
        Assert.Contains("deviceTypeInformation=""" & information & """", dtm.GetParameters(""))
    End Sub

    <Fact>
    Public Sub SetParametersWritesAChangedValue()
        ' A good value is stored as UInteger 2500. The frame is then told the new number, asked to
        ' save and asked to unlock its data set.
        Dim dtm As CommMainImpl = mFrame.NewDtm(2)
        Assert.True(dtm.SetParameters("", ChangedParameters(dtm, "ResponseTimeout", "2500")))
        Assert.Equal(CObj(2500UI), dtm.Parameter.GetValue("ResponseTimeout"))
        Assert.Contains("number=""2500""", mFrame.Called("OnParameterChanged"))
        Assert.NotNull(mFrame.Called("SaveRequest"))
        Assert.NotNull(mFrame.Called("UnlockDataSet"))
        ' A path to a variable the document does not hold sets nothing.
        Assert.True(dtm.SetParameters("fdt:DtmVariables[@name='Nowhere']", ChangedParameters(dtm, "ResponseTimeout", "3000")))
        Assert.Equal(CObj(2500UI), dtm.Parameter.GetValue("ResponseTimeout"))
    End Sub

    <Theory>
    <InlineData("ResponseTimeout", "20000", Nothing, "ResponseTimeout : Over the limit value")>
    <InlineData("KeepAliveInterval", "1", Nothing, "KeepAliveInterval : Under the limit value")>
    <InlineData("ResponseTimeout", "2500", "int", "ResponseTimeout : Value type miss match")>
    <InlineData("Parity", "7", Nothing, "Parity : Failed when value is written")>
    Public Sub SetParametersRefusesABadValueNamingIt(ByVal name As String, ByVal value As String, ByVal dataType As String, ByVal message As String)
        ' Each refusal returns False and leaves the value unchanged. It sends an error naming the
        ' variable and the reason: over or under the limit, a wrong data type, or an index the
        ' write refuses.
        Dim dtm As CommMainImpl = mFrame.NewDtm(2)
        Dim before As Object = dtm.Parameter.GetValue(name)
        Assert.False(dtm.SetParameters("", ChangedParameters(dtm, name, value, dataType)))
        Assert.Contains(message, mFrame.Called("OnErrorMessage"))
        Assert.Equal(before, dtm.Parameter.GetValue(name))
    End Sub

    <Fact>
    Public Sub SetParametersNeedsTheFramesLock()
        Dim dtm As CommMainImpl = mFrame.NewDtm(2)
        ' Without the frame's lock nothing is set: the timeout keeps its 1000 and no change notice
        ' is sent.
        mFrame.LockGranted = False
        Assert.False(dtm.SetParameters("", ChangedParameters(dtm, "ResponseTimeout", "2500")))
        Assert.Equal(CObj(1000UI), dtm.Parameter.GetValue("ResponseTimeout"))
        Assert.Null(mFrame.Called("OnParameterChanged"))
    End Sub

    <Theory>
    <InlineData(1, "0", "0")>
    <InlineData(2, "1", "0")>
    <InlineData(3, "0", "1")>
    Public Sub FunctionsEnableTheSettingsOfTheDeviceType(ByVal deviceType As Integer, ByVal serial As String, ByVal tcp As String)
        ' Serial settings are enabled only for type 2 and TCP settings only for type 3. The
        ' station number is enabled for every type.
        Dim functions As String = mFrame.NewDtm(deviceType).GetFunctions("")
        Assert.Contains("name=""SerialCommParameterize"" functionId=""1"" descriptor=""Serial line settings"" enabled=""" & serial & """", functions)
        Assert.Contains("name=""SlaveAddress"" functionId=""2"" descriptor=""Station number"" enabled=""1""", functions)
        Assert.Contains("name=""TcpParameterize"" functionId=""4"" descriptor=""TCP settings"" enabled=""" & tcp & """", functions)
    End Sub

    <Fact>
    Public Sub ActiveXNamesTheDialogOfEachFunction()
        Dim dtm As CommMainImpl = mFrame.NewDtm(1)
        ' The ids returned are the Guid attributes on the dialog classes. The next assert ties
        ' function 1's id to SerialParamSetting's GUID.
        Assert.Equal("EFEDA835-F0B4-4711-9CDD-AC55B48F7FF0", dtm.GetActiveXGuid(FunctionCall("functionId=""1""")))
        Assert.Equal("C73E6074-2578-455b-9D38-8D7D64321C57", dtm.GetActiveXGuid(FunctionCall("functionId=""2""")))
        Assert.Equal("F39E36D6-2FDB-4250-A096-206FE9FF0529", dtm.GetActiveXGuid(FunctionCall("functionId=""4""")))
        Assert.Equal(GetType(SerialParamSetting).GUID, New Guid(dtm.GetActiveXGuid(FunctionCall("functionId=""1"""))))
        Assert.Equal("Soltezo.ModbusComm.SerialParamSetting", dtm.GetActiveXProgId(FunctionCall("functionId=""1""")))
        Assert.Equal("Soltezo.ModbusComm.SlaveAddressSetting", dtm.GetActiveXProgId(FunctionCall("functionId=""2""")))
        Assert.Equal("Soltezo.ModbusComm.TcpParamSetting", dtm.GetActiveXProgId(FunctionCall("functionId=""4""")))
        ' An unknown function id and a missing one both give Nothing for the GUID and the ProgId.
        Assert.Null(dtm.GetActiveXGuid(FunctionCall("functionId=""3""")))
        Assert.Null(dtm.GetActiveXProgId(FunctionCall("functionId=""3""")))
        Assert.Null(dtm.GetActiveXGuid(FunctionCall("")))
        Assert.Null(dtm.GetActiveXProgId(FunctionCall("")))
    End Sub

    <Fact>
    Public Sub StatusLanguageConfigAndPrivateDialog()
        Dim dtm As CommMainImpl = mFrame.NewDtm(1)
        Assert.Contains("<DtmDeviceStatus fdt:statusFlag=""ok""", dtm.GetDeviceStatus())
        ' Two of these language ids are accepted and the third is refused.
        Assert.True(dtm.SetLanguage(1033))
        Assert.True(dtm.SetLanguage(1041))
        Assert.False(dtm.SetLanguage(1031))
        Assert.True(dtm.Config(""))
        Assert.True(dtm.PrivateDialogEnabled(True))
    End Sub

    <Fact>
    Public Sub OnlineAndOffline()
        Dim dtm As CommMainImpl = mFrame.NewDtm(1)
        ' Going online reports True to the frame and opens the channel. Preparing to release
        ' reports False, sends the prepared notice and closes the channel.
        Assert.True(dtm.SetCommunication(Nothing))
        Assert.Equal("OnOnlineStateChanged|DTM1|True", mFrame.Called("OnOnlineStateChanged"))
        Assert.True(dtm.ChannelOpenStatus)
        Assert.True(dtm.PrepareToReleaseCommunication())
        Assert.Contains("OnOnlineStateChanged|DTM1|False", mFrame.Calls)
        Assert.NotNull(mFrame.Called("OnPreparedToReleaseCommunication|DTM1"))
        Assert.False(dtm.ChannelOpenStatus)
        Assert.True(dtm.ReleaseCommunication())
    End Sub

    <Fact>
    Public Sub SaveAndLoadBringTheInstanceBack()
        ' The instance is saved after Parity is changed to 2, then loaded into a DTM created as
        ' type 0. The loaded DTM takes its device name, protocol, parameters and functions from
        ' the stream.
        Dim dtm As CommMainImpl = mFrame.NewDtm(2)
        Assert.True(dtm.SetParameters("", ChangedParameters(dtm, "Parity", "2")))
        Dim saved As New MemoryStream()
        dtm.Save(New Frame.FileStream(saved), True)
        Dim loaded As CommMainImpl = mFrame.NewDtm(0)
        ' Save leaves the stream at its end, so the position is reset before Load reads it.
        saved.Position = 0
        loaded.Load(New Frame.FileStream(saved))
        Assert.Equal("Modbus-RTU over Serial Line", loaded.DeviceName)
        Assert.Equal({CommMainImpl.ModbusSLUuid}, loaded.ProtocolList)
        Assert.Equal(CObj(2UI), loaded.Parameter.GetValue("Parity"))
        Assert.Equal(dtm.GetParameters(""), loaded.GetParameters(""))
        Assert.Equal(dtm.GetFunctions(""), loaded.GetFunctions(""))
    End Sub

    <Fact>
    Public Sub ReleaseWithNoChildren()
        ' With no child devices, both delete and release succeed, and the frame gets the
        ' prepared-to-release notice.
        Dim dtm As CommMainImpl = mFrame.NewDtm(1)
        Assert.True(dtm.PrepareToDelete())
        Assert.True(dtm.PrepareToRelease())
        Assert.NotNull(mFrame.Called("OnPreparedToRelease|DTM1"))
    End Sub

    <Fact>
    Public Sub UnsupportedServicesThrow()
        Dim dtm As CommMainImpl = mFrame.NewDtm(1)
        Dim calls As New List(Of Action) From {
            Sub() dtm.GetDocumentation(""), Sub() dtm.Compare(), Sub() dtm.InitCompare(""), Sub() dtm.ReleaseCompare(),
            Sub() dtm.Verify(), Sub() dtm.Compare1(), Sub() dtm.GetItemList(), Sub() dtm.Read(""), Sub() dtm.Write(""),
            Sub() dtm.OnParameterChanged("", "")}
        ' Each of these services throws NotImplementedException with the same literal message,
        ' placeholder included.
        For Each service As Action In calls
            Assert.Equal("Unsuppoted service(%s).", Assert.Throws(Of NotImplementedException)(service).Message)
        Next
    End Sub

End Class
