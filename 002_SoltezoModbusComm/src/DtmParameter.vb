' Holds a DTM's complete parameter set as a deserialized XML schema tree and exposes it by
' variable name. Init parses XML into mParameter, either the embedded template or text the caller
' supplies. MakeList then flattens the nested DtmVariables/DtmVariable tree into three lookups,
' which GetValue, SetValue, GetParameterAttribute and SetParameterAttribute read and write in
' place. The bus-information properties walk the tree again on every read and write instead of
' caching results. SetParameter parses incoming XML into a second DtmParameter, copies over the
' bus settings and changed variant values selected by an XPath, and reports failures through the
' FDT container. Init must run before any other member, and CommMain must be set before
' NotifyChanged or a failing SetParameter.
Imports System.Xml
''' <summary>
''' DtmParameterクラスは、全てのパラメータ情報を保持する
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Friend Class DtmParameter

#Region "Constants"
#Region "Common"
    ''' <summary>
    ''' 共通パラメータ：通信用COMポート名称
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmPortName As String = "PortName"
    ''' <summary>
    ''' 共通パラメータ：通信速度
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmBaudrate As String = "Baudrate"
    ''' <summary>
    ''' 共通パラメータ：パリティビット
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmParity As String = "Parity"
    ''' <summary>
    ''' 共通パラメータ：データ長
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmDataLength As String = "DataLength"
    ''' <summary>
    ''' 共通パラメータ：スタートビット長
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmStartBit As String = "StartBit"
    ''' <summary>
    ''' 共通パラメータ：ストップビット長
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmStopBit As String = "StopBit"
    ''' <summary>
    ''' 共通パラメータ：サイレントインターバル
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmSilentInterval As String = "SilentInterval"
    ''' <summary>
    ''' 共通パラメータ：レスポンスタイムアウト時間
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmResponseTimeout As String = "ResponseTimeout"
#End Region

#Region "TCP"
    ''' <summary>
    ''' TCP用パラメータ：接続先機器のIPアドレス
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmIpAddressName As String = "IpAddress"
    ''' <summary>
    ''' TCP用パラメータ：TCPコネクトタイムアウト時間
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmConnectTimeoutName As String = "ConnectTimeout"
    ''' <summary>
    ''' TCP用パラメータ：TCPセンドタイムアウト時間
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmSendTimeoutName As String = "SendTimeout"
    ''' <summary>
    ''' TCP用パラメータ：TCPレシーブタイムアウト時間
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmRecvTimeoutName As String = "RecvTimeout"
    ''' <summary>
    ''' TCP用パラメータ：KeepAlive有効/無効
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmKeepAliveEnableName As String = "KeepAliveEnable"
    ''' <summary>
    ''' TCP用パラメータ：KeepAliveパケット送信間隔
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmKeepAliveIntervalName As String = "KeepAliveInterval"
    ''' <summary>
    ''' TCP用パラメータ：IP検索開始アドレス
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmScanStartIPName As String = "ScanStartIP"
    ''' <summary>
    ''' TCP用パラメータ：IP検索終了アドレス
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DtmScanEndIPName As String = "ScanEndIP"
#End Region

#End Region

#Region "Members"
    ''' <summary>
    ''' 通信を実施するオブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    <NonSerialized()> Private mCommMainImpl As CommMainImpl

    ''' <summary>
    ''' DTMの全パラメータ情報
    ''' </summary>
    ''' <remarks></remarks>
    Private mParameter As Hitachi.DeviceSchema.DTMParameterSchema

    ''' <summary>
    ''' 変数リスト
    ''' 名称-定義名
    ''' </summary>
    ''' <remarks></remarks>
    Private mVariablesList As Specialized.NameValueCollection

    ''' <summary>
    ''' 変数リスト
    ''' 定義名-変数
    ''' </summary>
    ''' <remarks></remarks>
    Private mVariableList As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_DtmVariable)

    ''' <summary>
    ''' Maps a variable name to the Fdt_Variant holding its value. MakeList adds only variables
    ''' whose Value group is a variant, so a name can be in VariableList but missing here. GetValue,
    ''' SetValue and SetParameter index it directly by name.
    ''' </summary>
    Private mVariantList As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)

    ''' <summary>
    ''' FdtChannelClient.dllでオンラインコンペアのサポート状況に非サポート設定を行うためのフラグ
    ''' </summary>
    ''' <remarks>非サポートの場合、FdtChannelClient.dllではTRUE設定して渡して来る</remarks>
    Private mSupportOnlineCompare As Boolean = False

    ''' <summary>
    ''' キャンセル
    ''' </summary>
    ''' <remarks></remarks>
    <NonSerialized()> Private mCancelRequest As Boolean = False

    ''' <summary>
    ''' UserDefinedBus : デバイスから読み込んだ情報を保持する
    ''' </summary>
    ''' <remarks></remarks>
    Private mUserDefinedBus As Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus

#End Region

#Region "Properties"
    ''' <summary>
    ''' 通信を実施するオブジェクト
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend WriteOnly Property CommMain() As CommMainImpl
        Set(ByVal value As CommMainImpl)
            ' The field is NonSerialized, so it is lost when this object is serialized.
            ' NotifyChanged and the error path of SetParameter read FdtContainer and SystemTag
            ' from it, so it must be assigned before those run.
            mCommMainImpl = value
        End Set
    End Property

    Friend ReadOnly Property DeviceTypeInfo() As Hitachi.DeviceSchema.Fdt_DtmDeviceType
        Get
            ' SetDeviceType keeps CurrentDeviceType in step with the FDT item's DtmDeviceType.
            ' Reading this before Init fails because mParameter is still Nothing.
            Return mParameter.CurrentDeviceType
        End Get
    End Property

    ''' <summary>
    ''' 変数機能
    ''' </summary>
    ''' <remarks></remarks>
    Friend ReadOnly Property VariablesList() As Specialized.NameValueCollection
        Get
            ' MakeList fills this collection. Each key is the name of an enclosing DtmVariables
            ' group, with the root group used for top-level variables. Each key holds every
            ' variable name under that group, since NameValueCollection keeps several values per
            ' key.
            Return mVariablesList
        End Get
    End Property

    Friend ReadOnly Property VariableList() As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_DtmVariable)
        Get
            ' Returns the field itself, the same dictionary GetParameterAttribute and
            ' SetParameterAttribute use. Each Init replaces it with a new instance.
            Return mVariableList
        End Get
    End Property

    Friend ReadOnly Property VariantList() As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)
        Get
            ' Returns the live map rather than a copy, so callers can change variant values
            ' directly through it.
            Return mVariantList
        End Get
    End Property

    ''' <summary>
    ''' FdtChannelClient.dllでオンラインコンペアのサポート状況に非サポート設定を行うためのフラグ
    ''' </summary>
    ''' <value>非サポートの場合、FdtChannelClient.dllではTRUE設定して渡して来る</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property SupportOnlineCompare() As Boolean
        Set(ByVal value As Boolean)
            ' This flag lives in a serializable field, so it survives serialization of this
            ' object, while the communication object and the cancel flag do not.
            mSupportOnlineCompare = value
        End Set
        Get
            Return mSupportOnlineCompare
        End Get
    End Property

    ''' <summary>
    ''' キャンセル
    ''' </summary>
    ''' <value>True...キャンセル</value>
    ''' <remarks></remarks>
    Friend WriteOnly Property CancelRequest() As Boolean
        Set(ByVal value As Boolean)
            mCancelRequest = value
        End Set
    End Property

#Region "ConfigurationParameter"

    Friend Property SlaveAddress() As UInt32
        Set(ByVal value As UInt32)
            ' Writes the value to every SlaveAddress group whose slaveAddressSpecified is set,
            ' across all FDT items and all BusInformation entries. Groups without that flag are
            ' left untouched, so if none has it the call changes nothing.
            For Each Item In mParameter.Items
                If TypeOf Item Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
                    For Each BusInformation As Hitachi.DeviceSchema.DTMParameterSchemaBusInformation In CType(Item, Hitachi.DeviceSchema.DTMParameterSchemaFDT).DtmDevice.BusInformation
                        For Each BusInfoGroup In BusInformation.GroupInBusInformation
                            If TypeOf BusInfoGroup Is Hitachi.DeviceSchema.DTMParameterSchemaSlaveAddress AndAlso CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaSlaveAddress).slaveAddressSpecified Then
                                CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaSlaveAddress).slaveAddress = value
                            End If
                        Next
                    Next BusInformation
                End If
            Next Item
        End Set
        Get
            ' 0 marks "no address". It is returned when no FDT item holds a SlaveAddress group
            ' with slaveAddressSpecified set.
            Dim address As UInt32 = 0 'ここの値は無効値にする
            For Each Item In mParameter.Items
                If TypeOf Item Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
                    For Each BusInformation As Hitachi.DeviceSchema.DTMParameterSchemaBusInformation In CType(Item, Hitachi.DeviceSchema.DTMParameterSchemaFDT).DtmDevice.BusInformation
                        For Each BusInfoGroup In BusInformation.GroupInBusInformation
                            If TypeOf BusInfoGroup Is Hitachi.DeviceSchema.DTMParameterSchemaSlaveAddress AndAlso CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaSlaveAddress).slaveAddressSpecified Then
                                ' There is no early exit, so when several groups qualify, the last
                                ' one visited in tree order wins.
                                address = CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaSlaveAddress).slaveAddress
                            End If
                        Next
                    Next BusInformation
                End If
            Next Item

            Return address
        End Get
    End Property

    ''' <summary>
    ''' モドバスのバスアクセス情報を取得する
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property UserDefinedBus() As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB
        Set(ByVal value As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB)
            ' Replaces GroupInUserDefinedBus only where it already holds a ModbusUSB object. A TCP
            ' entry is therefore never overwritten with USB data, and a bus without USB data does
            ' not gain any.
            For Each Item In mParameter.Items
                If TypeOf Item Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
                    For Each BusInformation As Hitachi.DeviceSchema.DTMParameterSchemaBusInformation In CType(Item, Hitachi.DeviceSchema.DTMParameterSchemaFDT).DtmDevice.BusInformation
                        For Each BusInfoGroup In BusInformation.GroupInBusInformation
                            If TypeOf (BusInfoGroup) Is Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus Then
                                Dim groupValue As Object = CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus
                                If TypeOf (groupValue) Is Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB Then
                                    CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus = value
                                End If
                            End If
                        Next
                    Next BusInformation
                End If
            Next Item
        End Set
        Get
            ' Returns Nothing when no UserDefinedBus group carries a ModbusUSB object. As with
            ' SlaveAddress, the last match in tree order wins.
            Dim result As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB = Nothing
            For Each Item In mParameter.Items
                If TypeOf Item Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
                    For Each BusInformation As Hitachi.DeviceSchema.DTMParameterSchemaBusInformation In CType(Item, Hitachi.DeviceSchema.DTMParameterSchemaFDT).DtmDevice.BusInformation
                        For Each BusInfoGroup In BusInformation.GroupInBusInformation
                            If TypeOf (BusInfoGroup) Is Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus Then
                                Dim userDefinedBusValue As Object = CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus
                                If TypeOf (userDefinedBusValue) Is Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB Then
                                    result = CType(userDefinedBusValue, Hitachi.DeviceSchema.HITModbusAddressSchemaModbusUSB)
                                End If
                            End If
                        Next
                    Next BusInformation
                End If
            Next Item
            Return result
        End Get
    End Property

    ''' <summary>
    ''' ModbusのTCPバスアクセス情報を取得する
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property UserDefinedBusTCP() As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP
        Set(ByVal value As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP)
            ' Works like UserDefinedBus but for the TCP variant: only groups that already hold a
            ' ModbusTCP object are replaced.
            For Each Item In mParameter.Items
                If TypeOf Item Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
                    For Each BusInformation As Hitachi.DeviceSchema.DTMParameterSchemaBusInformation In CType(Item, Hitachi.DeviceSchema.DTMParameterSchemaFDT).DtmDevice.BusInformation
                        For Each BusInfoGroup In BusInformation.GroupInBusInformation
                            If TypeOf (BusInfoGroup) Is Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus Then
                                Dim groupValue As Object = CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus
                                If TypeOf (groupValue) Is Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP Then
                                    CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus = value
                                End If
                            End If
                        Next
                    Next BusInformation
                End If
            Next Item
        End Set
        Get
            ' Returns Nothing when no ModbusTCP entry exists, and SetParameter relies on that to
            ' skip copying TCP settings.
            Dim result As Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP = Nothing
            For Each Item In mParameter.Items
                If TypeOf Item Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
                    For Each BusInformation As Hitachi.DeviceSchema.DTMParameterSchemaBusInformation In CType(Item, Hitachi.DeviceSchema.DTMParameterSchemaFDT).DtmDevice.BusInformation
                        For Each BusInfoGroup In BusInformation.GroupInBusInformation
                            If TypeOf (BusInfoGroup) Is Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus Then
                                Dim userDefinedBusValue As Object = CType(BusInfoGroup, Hitachi.DeviceSchema.DTMParameterSchemaUserDefinedBus).GroupInUserDefinedBus
                                If TypeOf (userDefinedBusValue) Is Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP Then
                                    result = CType(userDefinedBusValue, Hitachi.DeviceSchema.HITModbusAddressSchemaModbusTCP)
                                End If
                            End If
                        Next
                    Next BusInformation
                End If
            Next Item
            Return result
        End Get
    End Property

    Friend Property DeviceTypeInformation() As String
        Set(ByVal value As String)
            ' Assigns only when the text differs, so an equal value leaves the tree untouched.
            If mParameter.CurrentDeviceType.deviceTypeInformation <> value Then
                mParameter.CurrentDeviceType.deviceTypeInformation = value
            End If
        End Set
        Get
            Return mParameter.CurrentDeviceType.deviceTypeInformation
        End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Constructor"
    ''' <summary>
    ''' Leaves mParameter and the lookup tables Nothing. One of the Init overloads must run before
    ''' any property or method that reads them.
    ''' </summary>
    Friend Sub New()
    End Sub
#End Region

    Friend Sub SetDeviceType(ByVal devType As Hitachi.DeviceSchema.Fdt_DtmDeviceType)
        ' Acts only when the first item is the FDT section. Otherwise the FDT item and
        ' CurrentDeviceType keep their old values and no error is raised.
        If mParameter.Items.Length >= 1 AndAlso TypeOf mParameter.Items(0) Is Hitachi.DeviceSchema.DTMParameterSchemaFDT Then
            Dim parameterSchemaFDT As Hitachi.DeviceSchema.DTMParameterSchemaFDT = mParameter.Items(0)
            parameterSchemaFDT.DtmDeviceType = devType
            ' CurrentDeviceType is updated together with the FDT item, so DeviceTypeInfo and
            ' DeviceTypeInformation reflect the new type.
            mParameter.CurrentDeviceType = devType
        End If
    End Sub

    ''' <summary>
    ''' 変数リストを生成する
    ''' </summary>
    ''' <param name="dtmVariables"></param>
    ''' <param name="vasName"></param>
    ''' <param name="vasList"></param>
    ''' <param name="vabList"></param>
    ''' <remarks></remarks>
    Private Sub MakeList(ByVal dtmVariables As Object(), ByVal vasName As String, ByVal vasList As Specialized.NameValueCollection, ByVal vabList As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_DtmVariable), ByVal vatList As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant))
        ' Walks a mixed array depth-first. Fdt_DtmVariable entries are recorded, Fdt_DtmVariables
        ' groups recurse with their own name as vasName, and anything else is ignored. Any of the
        ' three targets may be Nothing to skip filling it.
        For Each variable In dtmVariables
            If TypeOf variable Is Hitachi.DeviceSchema.Fdt_DtmVariable Then
                Dim dtmVariable As Hitachi.DeviceSchema.Fdt_DtmVariable = variable
                ' All levels are flattened into one key space, so Dictionary.Add throws
                ' ArgumentException if two variables anywhere in the tree share a name.
                If Not (vabList Is Nothing) Then vabList.Add(dtmVariable.name, dtmVariable)
                ' Records the variable under its direct parent group's name. An empty or missing
                ' group name records nothing here.
                If (Not String.IsNullOrEmpty(vasName) AndAlso Not vasList Is Nothing) Then vasList.Add(vasName, dtmVariable.name)
                ' Only variant-valued variables reach vatList; all other variables appear only in
                ' vabList.
                If TypeOf dtmVariable.Value.GroupInValue Is Hitachi.DeviceSchema.Fdt_Variant Then
                    Dim [variant] = CType(dtmVariable.Value.GroupInValue, Hitachi.DeviceSchema.Fdt_Variant)
                    If Not vatList Is Nothing Then vatList.Add(dtmVariable.name, [variant])
                End If
            End If
            If TypeOf variable Is Hitachi.DeviceSchema.Fdt_DtmVariables Then
                Dim dtmVariables_ As Hitachi.DeviceSchema.Fdt_DtmVariables = variable
                Dim name As String = dtmVariables_.name
                ' Passes the group's own name, so a variable two levels down is listed under its
                ' immediate group rather than the top one.
                MakeList(dtmVariables_.GroupInDtmVariables, name, vasList, vabList, vatList)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Find Target DtmVariable
    ''' </summary>
    ''' <param name="xpath"></param>
    ''' <param name="dtmVariables"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeSpecifiedList(ByVal xpath As String, ByVal dtmVariables As Object()) As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)
        ' Stays Nothing when any named step in the path cannot be found. SetParameter treats
        ' Nothing as "nothing to apply".
        Dim dtmVariableList As IDictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant) = Nothing
        Dim variableList As IList(Of String) = New List(Of String)
        ' Splits the path on "/" and scans each step for a name between its first and last single
        ' quote. For example, "fdt:DtmVariables[@name='Setup']/fdt:DtmVariable[@name='Gain']"
        ' yields Setup, then Gain. Steps without a DtmVariables or DtmVariable name predicate are
        ' dropped.
        Dim xpathArray() As String = xpath.Split(New Char() {"/"c})
        For Each xpath_ In xpathArray
            Dim startIndex As Integer
            Dim lastIndex As Integer
            ' The DtmVariables pattern cannot match a DtmVariable step, and the reverse also holds
            ' because the "s" breaks the substring, so each step adds at most one name.
            If xpath_.Contains("fdt:DtmVariables[@name=") Then
                startIndex = xpath_.IndexOf("'") + 1
                lastIndex = xpath_.LastIndexOf("'")
                ' startIndex < lastIndex requires at least one character between the quotes, so an
                ' empty name or a lone quote adds nothing.
                If startIndex >= 0 And lastIndex >= 0 And startIndex < lastIndex Then
                    variableList.Add(xpath_.Substring(startIndex, lastIndex - startIndex))
                End If
            End If
            If xpath_.Contains("fdt:DtmVariable[@name=") Then
                startIndex = xpath_.IndexOf("'") + 1
                lastIndex = xpath_.LastIndexOf("'")
                If startIndex >= 0 And lastIndex >= 0 And startIndex < lastIndex Then
                    variableList.Add(xpath_.Substring(startIndex, lastIndex - startIndex))
                End If
            End If
        Next

        Dim dtmVariablesObject = dtmVariables
        Dim isFind As Boolean = True

        ' Descends one level per collected name. With no names the whole given array is kept, so
        ' an xpath without variable predicates selects every variant in the tree.
        For Each path As String In variableList
            dtmVariablesObject = GetNamedObject(path, dtmVariablesObject)
            If dtmVariablesObject Is Nothing Then
                isFind = False
                Exit For
            End If
        Next

        If isFind Then
            dtmVariableList = New Dictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)
            ' Fills only the variant map; passing Nothing for the group name and the other lists
            ' makes MakeList skip them. With the Setup/Gain example the result holds just Gain, or
            ' every variant under Setup if the path stops at Setup.
            MakeList(dtmVariablesObject, Nothing, Nothing, Nothing, dtmVariableList)
        End If

        Return dtmVariableList
    End Function

    ''' <summary>
    ''' Searches only the direct children of dtmVariables, not deeper levels, and returns the first
    ''' child whose name matches.
    ''' </summary>
    Private Function GetNamedObject(ByVal name As String, ByVal dtmVariables As Object) As Object()
        Dim dtmVariablesObject As Object() = Nothing
        For Each variable In dtmVariables
            If TypeOf variable Is Hitachi.DeviceSchema.Fdt_DtmVariables Then
                Dim dtmVariables_ As Hitachi.DeviceSchema.Fdt_DtmVariables = variable
                If dtmVariables_.name = name Then
                    ' A matching group yields its children, so the next path step searches inside
                    ' it.
                    dtmVariablesObject = dtmVariables_.GroupInDtmVariables
                    Exit For
                End If
            End If
            If TypeOf variable Is Hitachi.DeviceSchema.Fdt_DtmVariable Then
                Dim dtmVariable As Hitachi.DeviceSchema.Fdt_DtmVariable = variable
                If dtmVariable.name = name Then
                    ' Wraps a matching single variable in a new array so MakeList can treat it
                    ' like a group. New Object(1) allocates two slots; the unused one stays
                    ' Nothing, which the TypeOf checks in MakeList skip.
                    dtmVariablesObject = New Object(1) {}
                    dtmVariablesObject(0) = variable
                    Exit For
                End If
            End If
        Next

        ' Returns Nothing when no child carries the name, which ends the walk in
        ' MakeSpecifiedList.
        Return dtmVariablesObject
    End Function

    Friend Sub Init()
        ' Parses the embedded template resource, which gives the default parameter set.
        Dim xml_template As String = DocTemplate.ReadXmlTextFile(My.Resources.ParameterXmlTemplate)

        ' Each Init builds a fresh tree and fresh lookup tables, so dictionaries obtained earlier
        ' from VariableList or VariantList no longer reflect this object's state.
        mParameter = New Hitachi.DeviceSchema.DTMParameterSchema
        mParameter.Deserialize(xml_template)
        mVariablesList = New Specialized.NameValueCollection
        mVariableList = New Dictionary(Of String, Hitachi.DeviceSchema.Fdt_DtmVariable)
        mVariantList = New Dictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)

        Dim name As String = mParameter.Variables.name
        ' The root group's name becomes the VariablesList key for top-level variables.
        MakeList(mParameter.Variables.GroupInDtmVariables, name, mVariablesList, mVariableList, mVariantList)
    End Sub


    ''' <summary>
    ''' Same as Init() but parses XML supplied by the caller. SetParameter uses it to load incoming
    ''' data into a temporary instance.
    ''' </summary>
    Friend Sub Init(ByVal xmlText As String)
        mParameter = New Hitachi.DeviceSchema.DTMParameterSchema
        mParameter.Deserialize(xmlText)
        mVariablesList = New Specialized.NameValueCollection
        mVariableList = New Dictionary(Of String, Hitachi.DeviceSchema.Fdt_DtmVariable)
        mVariantList = New Dictionary(Of String, Hitachi.DeviceSchema.Fdt_Variant)

        Dim name As String = mParameter.Variables.name
        MakeList(mParameter.Variables.GroupInDtmVariables, name, mVariablesList, mVariableList, mVariantList)
    End Sub

    ''' <summary>
    ''' Sends the current tree, serialized by SerializeXdr, to the container only if the container
    ''' implements IDtmEvents; otherwise nothing is reported. CommMain must be set before this call.
    ''' </summary>
    Friend Sub NotifyChanged()
        '変更通知

        If TypeOf mCommMainImpl.FdtContainer Is Jigfdt.Fdt100.IDtmEvents Then
            Dim xml As String = mParameter.SerializeXdr()
            Dim dtmEvents As Jigfdt.Fdt100.IDtmEvents = mCommMainImpl.FdtContainer
            dtmEvents.OnParameterChanged(mCommMainImpl.SystemTag, xml)
        End If
    End Sub

    Friend Function GetValue(ByVal name As String) As Object
        ' The dictionary indexer throws KeyNotFoundException for a name that is not a variant;
        ' there is no fallback.
        Dim [variant] As Hitachi.DeviceSchema.Fdt_Variant = mVariantList(name)
        Return [variant].ToValue
    End Function

    Friend Function SetValue(ByVal name As String, ByVal value As Object) As Boolean
        Dim [variant] As Hitachi.DeviceSchema.Fdt_Variant = mVariantList(name)
        ' A False from the variant becomes an ArgumentException carrying the name and value, so a
        ' returned value is always True.
        Dim result As Boolean = [variant].SetValue(value)
        If Not result Then
            Throw New ArgumentException(String.Format(My.Resources.FailToWriteParameterValue, name, value.ToString))
        End If
        Return result
    End Function

    Friend Function GetParameterAttribute(ByVal name As String) As ParameterAttribute
        ' An unknown name throws from the indexer, so the Nothing check only covers a name stored
        ' with a Nothing entry.
        Dim dtmVariable As Hitachi.DeviceSchema.Fdt_DtmVariable = mVariableList(name)
        If dtmVariable Is Nothing Then Return Nothing

        Dim attr As New ParameterAttribute
        attr.Name = dtmVariable.name
        attr.Descriptor = dtmVariable.descriptor
        attr.Status = dtmVariable.statusFlag
        ' When several NumberData bounds exist, the last one read sets LowerRange or UpperRange.
        ' Bounds of other data types are ignored, leaving the attribute's defaults.
        For Each ranges As Hitachi.DeviceSchema.Fdt_Ranges In dtmVariable.Ranges
            For Each range As Hitachi.DeviceSchema.Fdt_Range In ranges.Range
                For Each lowerRange_ In range.LowerRange.GroupInLowerRange
                    If TypeOf (lowerRange_) Is Hitachi.DeviceSchema.Fdt_NumberData Then
                        Dim lowerRange As Hitachi.DeviceSchema.Fdt_NumberData = lowerRange_
                        attr.LowerRange = lowerRange.number
                    End If
                Next
                For Each upperRange_ In range.UpperRange.GroupInUpperRange
                    If TypeOf (upperRange_) Is Hitachi.DeviceSchema.Fdt_NumberData Then
                        Dim upperRange As Hitachi.DeviceSchema.Fdt_NumberData = upperRange_
                        attr.UpperRange = upperRange.number
                    End If
                Next
            Next
        Next
        For Each unit As Hitachi.DeviceSchema.Fdt_Unit In dtmVariable.Unit
            For Each unitVar_ In unit.GroupInUnit
                If TypeOf (unitVar_) Is Hitachi.DeviceSchema.Fdt_EnumeratorVariable Then
                    Dim unitVar As Hitachi.DeviceSchema.Fdt_EnumeratorVariable = unitVar_
                    ' Unit takes the name of the currently selected entry, while UnitList receives
                    ' every entry name with its index. SetParameterAttribute later uses UnitList
                    ' to look up the index for a unit name.
                    attr.Unit = unitVar.Variable.EnumeratorEntry.name
                    For Each entries In unitVar.EnumeratorEntries
                        For Each entry In entries.EnumeratorEntry
                            attr.UnitList.Add(entry.name, entry.index)
                        Next
                    Next
                End If
            Next
        Next
        ' Access flags and variant details are filled only when the variable has a Value;
        ' otherwise IsVariant keeps its default.
        If Not dtmVariable.Value Is Nothing Then
            attr.Read = dtmVariable.Value.readAccess
            attr.Write = dtmVariable.Value.writeAccess
            If mVariantList.ContainsKey(name) Then
                Dim [variant] As Hitachi.DeviceSchema.Fdt_Variant = mVariantList(name)
                attr.IsVariant = True
                attr.ValueType = [variant].dataType
                ' The schema stores byteLength unsigned and it is converted to Integer here;
                ' SetParameterAttribute converts it back.
                attr.ByteLength = CType([variant].byteLength, Integer)
                attr.DisplayFormat = [variant].displayFormat
                ' Enumeration variants expose their entries in ValueList as name-to-index pairs.
                If TypeOf ([variant].GroupInVariant) Is Hitachi.DeviceSchema.Fdt_EnumeratorVariable Then
                    Dim enumerationVar As Hitachi.DeviceSchema.Fdt_EnumeratorVariable = [variant].GroupInVariant
                    For Each entries In enumerationVar.EnumeratorEntries
                        For Each entry In entries.EnumeratorEntry
                            attr.ValueList.Add(entry.name, entry.index)
                        Next
                    Next
                End If
            End If
        End If
        Return attr
    End Function

    Friend Function SetParameterAttribute(ByVal name As String, ByVal attr As ParameterAttribute) As Boolean
        ' Writes attribute values back into the live schema objects, the reverse of
        ' GetParameterAttribute. An unknown name throws from the indexer in the same way.
        Dim dtmVariable As Hitachi.DeviceSchema.Fdt_DtmVariable = mVariableList(name)
        If dtmVariable Is Nothing Then Return False

        dtmVariable.descriptor = attr.Descriptor
        dtmVariable.statusFlag = attr.Status
        For Each ranges As Hitachi.DeviceSchema.Fdt_Ranges In dtmVariable.Ranges
            For Each range As Hitachi.DeviceSchema.Fdt_Range In ranges.Range
                For Each lowerRange_ In range.LowerRange.GroupInLowerRange
                    ' A Nothing bound in attr leaves the stored bound unchanged. Otherwise every
                    ' NumberData bound of that kind on the variable is overwritten with the same
                    ' value.
                    If TypeOf (lowerRange_) Is Hitachi.DeviceSchema.Fdt_NumberData And Not IsNothing(attr.LowerRange) Then
                        Dim lowerRange As Hitachi.DeviceSchema.Fdt_NumberData = lowerRange_
                        lowerRange.number = attr.LowerRange
                    End If
                Next
                For Each upperRange_ In range.UpperRange.GroupInUpperRange
                    If TypeOf (upperRange_) Is Hitachi.DeviceSchema.Fdt_NumberData And Not IsNothing(attr.UpperRange) Then
                        Dim upperRange As Hitachi.DeviceSchema.Fdt_NumberData = upperRange_
                        upperRange.number = attr.UpperRange
                    End If
                Next
            Next
        Next
        For Each unit As Hitachi.DeviceSchema.Fdt_Unit In dtmVariable.Unit
            For Each unitVar_ In unit.GroupInUnit
                If TypeOf (unitVar_) Is Hitachi.DeviceSchema.Fdt_EnumeratorVariable Then
                    Dim unitVar As Hitachi.DeviceSchema.Fdt_EnumeratorVariable = unitVar_
                    ' The unit name is always written, but the index only when UnitList knows that
                    ' name. An unknown unit therefore keeps the old index next to the new name.
                    unitVar.Variable.EnumeratorEntry.name = attr.Unit
                    If attr.UnitList.ContainsKey(attr.Unit) Then
                        unitVar.Variable.EnumeratorEntry.index = attr.UnitList(attr.Unit)
                    End If
                End If
            Next
        Next
        If Not dtmVariable.Value Is Nothing Then
            dtmVariable.Value.readAccess = attr.Read
            dtmVariable.Value.writeAccess = attr.Write
            ' Type, length and display format change only for variant-valued variables. The
            ' variant's enumeration entries and ranges are not edited.
            If mVariantList.ContainsKey(name) Then
                Dim [variant] As Hitachi.DeviceSchema.Fdt_Variant = mVariantList(name)
                [variant].dataType = attr.ValueType
                [variant].byteLength = CType(attr.ByteLength, UInt32)
                [variant].displayFormat = attr.DisplayFormat
            End If
        End If
        ' True only means the variable existed; this method does not validate the new values.
        Return True
    End Function

    ''' <summary>
    ''' XMLドキュメントを返します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetXmlDocument() As String
        ' Serializes the current tree in the same form NotifyChanged sends to the container.
        Return Me.mParameter.SerializeXdr()
    End Function

    ''' <summary>
    ''' Device Access Service - SetParameter
    ''' </summary>
    ''' <param name="xpath"></param>
    ''' <param name="xmlText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function SetParameter(ByVal xpath As String, ByVal xmlText As String) As Boolean
        ' Starts True and becomes False at the first rejected or failed variable. Later variables
        ' are still processed, and earlier writes stay applied.
        Dim result As Boolean = True

        '--------------------------------------------------------
        '__Begin__
        SharedResource.TraceEvent(Diagnostics.TraceEventType.Verbose, 0, xmlText)
        '--------------------------------------------------------


        Dim newParameter As New DtmParameter
        ' The temporary instance gets the same communication object. After that, only its parsed
        ' tree and lookup tables are read.
        newParameter.CommMain = mCommMainImpl
        newParameter.Init(xmlText)
        'xpathに含まれる変数が適用対象

        'XPATH判別

        Dim targetxpath_ = xpath.Split(New Char() {"/"c})
        ' These flags record which part of the tree the xpath addresses. Each step is compared as
        ' an exact whole string.
        Dim DtmDeviceType As Boolean = False
        Dim FDTPath As Boolean = False
        Dim BusInfoSlaveAddress As Boolean = False
        Dim BusInfoUserDefinedBus As Boolean = False
        For Each xstep In targetxpath_
            'fdt:ChannelReferences/fdt:ChannelReference/fdt:Protocol/fdt:Bus
            Select Case xstep
                ' Any of these steps blocks all bus-information copying below, even when bus steps
                ' also appear in the path.
                Case "fdt:DtmDeviceType", "fdt:ChannelReferences", "InternalTopology", "ExportedVariables"
                    DtmDeviceType = True
                Case "FDT", "DtmDevice", "BusInformation"
                    FDTPath = True
                    BusInfoSlaveAddress = True
                    BusInfoUserDefinedBus = True
                ' A later, more specific step narrows the flags set by FDT, DtmDevice or
                ' BusInformation. For example, "FDT/DtmDevice/BusInformation/SlaveAddress" ends
                ' with the SlaveAddress flag true and the UserDefinedBus flag false, so only the
                ' slave address is copied.
                Case "SlaveAddress"
                    FDTPath = True
                    BusInfoSlaveAddress = True
                    BusInfoUserDefinedBus = False
                Case "UserDefinedBus"
                    FDTPath = True
                    BusInfoSlaveAddress = False
                    BusInfoUserDefinedBus = True
            End Select
        Next


        ' Bus settings are copied straight from the incoming XML without the value checks applied
        ' to variables below.
        If Not DtmDeviceType And FDTPath Then
            If BusInfoSlaveAddress Then 'チェックいらない
                ' If the incoming XML has no specified slave address, its getter returns 0, and
                ' that 0 is written to every specified SlaveAddress group here.
                SlaveAddress = newParameter.SlaveAddress
            End If

            ' USB fields are copied only when both this tree and the incoming one hold a ModbusUSB
            ' entry. Each read of UserDefinedBus walks the tree again.
            If BusInfoUserDefinedBus AndAlso Not UserDefinedBus Is Nothing AndAlso Not newParameter.UserDefinedBus Is Nothing Then 'チェックいらない
                UserDefinedBus.slaveAddress = newParameter.UserDefinedBus.slaveAddress
                UserDefinedBus.slaveAddressSpecified = newParameter.UserDefinedBus.slaveAddressSpecified
                UserDefinedBus.slaveId = newParameter.UserDefinedBus.slaveId
                UserDefinedBus.usbHeader = newParameter.UserDefinedBus.usbHeader
            End If
            ' The TCP case works the same way: both sides must hold a ModbusTCP entry, otherwise
            ' the TCP settings stay as they are.
            If BusInfoUserDefinedBus AndAlso Not UserDefinedBusTCP Is Nothing AndAlso Not newParameter.UserDefinedBusTCP Is Nothing Then 'チェックいらない
                UserDefinedBusTCP.tcpAddress = newParameter.UserDefinedBusTCP.tcpAddress
                UserDefinedBusTCP.tcpPort = newParameter.UserDefinedBusTCP.tcpPort
                UserDefinedBusTCP.slaveAddress = newParameter.UserDefinedBusTCP.slaveAddress
                UserDefinedBusTCP.slaveAddressSpecified = newParameter.UserDefinedBusTCP.slaveAddressSpecified
            End If
        End If

        'xpath範囲内のリストを作る

        Dim targetList = MakeSpecifiedList(xpath, newParameter.mParameter.Variables.GroupInDtmVariables)

        '_Variant自体の置き換え（DtmVariable,DtmVariables配下のIF確認）
        '_Variantに定義されるEnumeratorEntries/RangesのListは編集しない。

        '適用対象のリストから値差分を探す。


        Dim errors As IDictionary(Of String, String) = New Dictionary(Of String, String)
        Dim ret As Boolean
        Dim variableName_ As String
        ' Iterates the incoming variants and lets targetList decide which ones the xpath covers.
        ' The checks run in a fixed order, and each failure records one error and moves on, so a
        ' name is added to errors at most once.
        For Each variableName_ In newParameter.mVariantList.Keys
            Dim parameterAttribute_ As ParameterAttribute
            Dim value_ As Object, variant_ As Hitachi.DeviceSchema.Fdt_Variant
            '開始位置
            If targetList Is Nothing OrElse targetList.ContainsKey(variableName_) = False Then
                ' When targetList is Nothing because a path step was not found, no variable is
                ' applied.
                Continue For
            End If
            '事前チェック(ベースインターフェース

            '名称チェック()
            If Me.mVariantList.ContainsKey(variableName_) = False Then
                ' A variable present in the incoming XML but absent from this device's parameters
                ' is rejected.
                result = False
                errors.Add(variableName_, "Incorrect name")
                Continue For
            End If

            '_ParmaterAttribute　取得
            parameterAttribute_ = GetParameterAttribute(variableName_)
            'writeAccess チェック
            If parameterAttribute_ Is Nothing Or parameterAttribute_.Write = 0 Then
                '初期設定は、ParmaterAttributeは表示するがPassword設定で変更不可にしてる
                Continue For
            End If
            '_Variant の選択
            variant_ = newParameter.mVariantList(variableName_)
            ' ToValue returning Nothing is reported as a type mismatch.
            value_ = variant_.ToValue
            If value_ Is Nothing Then
                result = False
                errors.Add(variableName_, "Value type miss match")
                Continue For
            End If
            'TypeCodeチェック
            If Not value_.GetType.Equals(Me.mVariantList(variableName_).ToValue.GetType) Then
                ' The incoming value must have the same runtime type as the current value; no
                ' conversion is attempted.
                result = False
                errors.Add(variableName_, "Value type miss match")
                Continue For
            End If
            '値の同一確認
            If mVariantList(variableName_).ValueEquals(value_) Then
                ' Unchanged values are skipped, so they are neither written nor range-checked.
                Continue For
            End If
            'リミットの設定がある場合、その判断
            If parameterAttribute_.ValueType = "byte" Or parameterAttribute_.ValueType = "float" Or parameterAttribute_.ValueType = "double" Or parameterAttribute_.ValueType = "int" Or parameterAttribute_.ValueType = "unsigned" Then
                ' Range checks apply only to these numeric type names, and a bound equal to 0
                ' counts as "no bound". For example, with LowerRange 10 and UpperRange 100, a
                ' value of 5 gives "Under the limit value", 150 gives "Over the limit value" and
                ' 50 passes. With LowerRange 0, a value of -5 passes the lower check.
                If (Not parameterAttribute_.LowerRange = 0) And parameterAttribute_.LowerRange.CompareTo(CType(value_, Decimal)) > 0 Then
                    result = False
                    errors.Add(variableName_, "Under the limit value")
                    Continue For
                End If
                If (Not parameterAttribute_.UpperRange = 0) And parameterAttribute_.UpperRange.CompareTo(CType(value_, Decimal)) < 0 Then
                    result = False
                    errors.Add(variableName_, "Over the limit value")
                    Continue For
                End If
            End If

            ' Writes into this instance's variant. A False from SetValue is recorded but does not
            ' undo earlier writes.
            ret = mVariantList(variableName_).SetValue(value_) '書き込み完了
            If Not ret Then
                result = False
                errors.Add(variableName_, "Failed when value is written. ")
            End If

        Next

        ' Joins all collected errors into one message with a "name : reason" line each, sends it
        ' to the container and traces it together with the rejected XML.
        If Not result Then
            Dim msg As String = "Parameter setting is failed." & vbCr & vbCr
            For Each variableName__ In errors.Keys
                msg += variableName__ + " : " + errors.Item(variableName__) + vbCr
            Next

            Dim dtmEvents As Jigfdt.Fdt100.IDtmEvents = mCommMainImpl.FdtContainer
            dtmEvents.OnErrorMessage(mCommMainImpl.SystemTag, msg)
            SharedResource.TraceEvent(Diagnostics.TraceEventType.Warning, 0, msg)
            SharedResource.TraceEvent(Diagnostics.TraceEventType.Verbose, 0, xmlText)
        End If

        ' False does not mean nothing was applied: variables that passed their checks keep their
        ' new values.
        Return result
    End Function


    ''' <summary>
    ''' パラメーターアップロード
    ''' </summary>
    ''' <param name="invokeId"></param>
    ''' <param name="xpath"></param>
    ''' <remarks></remarks>
    Friend Sub Upload(ByVal invokeId As String, ByVal xpath As Object)
    End Sub

    ''' <summary>
    ''' パラメーターセーブ
    ''' </summary>
    ''' <param name="invokeId"></param>
    ''' <param name="xpath"></param>
    ''' <remarks></remarks>
    Friend Sub Download(ByVal invokeId As String, ByVal xpath As Object)
    End Sub

#End Region

End Class
