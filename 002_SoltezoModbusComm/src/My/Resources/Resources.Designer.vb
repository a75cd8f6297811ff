Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The dtm is limitted in length ({0}) even if you try add it.
        '''</summary>
        Friend ReadOnly Property AddingDtmIsLimited() As String
            Get
                Return ResourceManager.GetString("AddingDtmIsLimited", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Address setting error
        '''</summary>
        Friend ReadOnly Property AddressSettingError() As String
            Get
                Return ResourceManager.GetString("AddressSettingError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Change
        '''</summary>
        Friend ReadOnly Property ChangeStr() As String
            Get
                Return ResourceManager.GetString("ChangeStr", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The same address is set for IP address and Subnet mask.
        '''</summary>
        Friend ReadOnly Property CommunicationEnvironmentError() As String
            Get
                Return ResourceManager.GetString("CommunicationEnvironmentError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Slave address conflicance is detected.
        '''</summary>
        Friend ReadOnly Property ConflictSlaveAddress() As String
            Get
                Return ResourceManager.GetString("ConflictSlaveAddress", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DtmDeviceStatus.xml.
        '''</summary>
        Friend ReadOnly Property DeviceStatusXmlTemplate() As String
            Get
                Return ResourceManager.GetString("DeviceStatusXmlTemplate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RS485 device address.
        '''</summary>
        Friend ReadOnly Property DeviceTypeSLInformation() As String
            Get
                Return ResourceManager.GetString("DeviceTypeSLInformation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TCP device address.
        '''</summary>
        Friend ReadOnly Property DeviceTypeTCPInformation() As String
            Get
                Return ResourceManager.GetString("DeviceTypeTCPInformation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to USB device address.
        '''</summary>
        Friend ReadOnly Property DeviceTypeUSBInformation() As String
            Get
                Return ResourceManager.GetString("DeviceTypeUSBInformation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DISABLE.
        '''</summary>
        Friend ReadOnly Property DisableText() As String
            Get
                Return ResourceManager.GetString("DisableText", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ENABLE.
        '''</summary>
        Friend ReadOnly Property EnableText() As String
            Get
                Return ResourceManager.GetString("EnableText", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Failed to write parameter value, parameter {0}.
        '''</summary>
        Friend ReadOnly Property FailToWriteParameterValue() As String
            Get
                Return ResourceManager.GetString("FailToWriteParameterValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DtmFunction.xml.
        '''</summary>
        Friend ReadOnly Property FunctionXmlTemplate() As String
            Get
                Return ResourceManager.GetString("FunctionXmlTemplate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Modbus Address is incorrect.
        '''</summary>
        Friend ReadOnly Property IncorrectModbusAddress() As String
            Get
                Return ResourceManager.GetString("IncorrectModbusAddress", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DtmInformation.xml.
        '''</summary>
        Friend ReadOnly Property InformationXmlTemplate() As String
            Get
                Return ResourceManager.GetString("InformationXmlTemplate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid Range. Please input digit characters between 2 and 100..
        '''</summary>
        Friend ReadOnly Property IntervalRangeErrorMessage() As String
            Get
                Return ResourceManager.GetString("IntervalRangeErrorMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to If  you scan a long time, please turn the power of the module again..
        '''</summary>
        Friend ReadOnly Property MessageBoxIPScanLongTime() As String
            Get
                Return ResourceManager.GetString("MessageBoxIPScanLongTime", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to IP and mask over -range. The IP addresses beyond a carry to 255 are not scanned..
        '''</summary>
        Friend ReadOnly Property MessageBoxIPScanOverRange() As String
            Get
                Return ResourceManager.GetString("MessageBoxIPScanOverRange", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error List for {0}.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleErrorFormat() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleErrorFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Online Error List for {0}.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleOnlineFormat() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleOnlineFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Scan Error List for {0}.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleScanFormat() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleScanFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RS settings.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleSlSettings() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleSlSettings", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RS slave setting.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleSlSlaveSetting() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleSlSlaveSetting", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TCP slave setting.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleTcpSlaveSetting() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleTcpSlaveSetting", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to USB slave setting.
        '''</summary>
        Friend ReadOnly Property MessageBoxTitleUsbSlaveSetting() As String
            Get
                Return ResourceManager.GetString("MessageBoxTitleUsbSlaveSetting", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to New.
        '''</summary>
        Friend ReadOnly Property NewStr() As String
            Get
                Return ResourceManager.GetString("NewStr", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unsuppoted service(%s)..
        '''</summary>
        Friend ReadOnly Property NoSupportServiceException() As String
            Get
                Return ResourceManager.GetString("NoSupportServiceException", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Now.
        '''</summary>
        Friend ReadOnly Property NowStr() As String
            Get
                Return ResourceManager.GetString("NowStr", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error List for {1}.{0}{0}Address({1}), 
        '''{2}.{0}{0}.
        '''</summary>
        Friend ReadOnly Property OnlineErrorListFormat() As String
            Get
                Return ResourceManager.GetString("OnlineErrorListFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error List for {1}.{0}{0}Address({1}), parameter({2}), 
        '''{3}.{0}{0}.
        '''</summary>
        Friend ReadOnly Property ParameterErrorListFormat() As String
            Get
                Return ResourceManager.GetString("ParameterErrorListFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Normal mode settings is failed even though the previous settings of slave address is successful. Please check the slave address.
        '''</summary>
        Friend ReadOnly Property ParameterSettingError() As String
            Get
                Return ResourceManager.GetString("ParameterSettingError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Failed to set parameter value.
        '''</summary>
        Friend ReadOnly Property ParameterSettingOnlineError() As String
            Get
                Return ResourceManager.GetString("ParameterSettingOnlineError", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DtmParameter.xml.
        '''</summary>
        Friend ReadOnly Property ParameterXmlTemplate() As String
            Get
                Return ResourceManager.GetString("ParameterXmlTemplate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Soltezo_.
        '''</summary>
        Friend ReadOnly Property Prefix() As String
            Get
                Return ResourceManager.GetString("Prefix", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Status: Warning.{0}Ethernet(TCP)module does not host any slave which has same slave address as this device.
        '''</summary>
        Friend ReadOnly Property ScannedDeviceSpecificMessage() As String
            Get
                Return ResourceManager.GetString("ScannedDeviceSpecificMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Scan Function is not available if application create only device catalog dtm..
        '''</summary>
        Friend ReadOnly Property ScanNotAvailable() As String
            Get
                Return ResourceManager.GetString("ScanNotAvailable", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Setting {0} to {1}.
        '''</summary>
        Friend ReadOnly Property SetValueMessage() As String
            Get
                Return ResourceManager.GetString("SetValueMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error List for {1}.{0}{0}Slave address({1}), parameter({2}), 
        '''{3}.{0}{0}.
        '''</summary>
        Friend ReadOnly Property SLParameterErrorListFormat() As String
            Get
                Return ResourceManager.GetString("SLParameterErrorListFormat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Subnetmask.
        '''</summary>
        Friend ReadOnly Property Subnetmask() As String
            Get
                Return ResourceManager.GetString("Subnetmask", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Invalid Range. Please input digit characters between 1 and 30..
        '''</summary>
        Friend ReadOnly Property TimeoutRangeErrorMessage() As String
            Get
                Return ResourceManager.GetString("TimeoutRangeErrorMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unspecified.
        '''</summary>
        Friend ReadOnly Property UnspecifiedIP() As String
            Get
                Return ResourceManager.GetString("UnspecifiedIP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Version inforamtion.
        '''</summary>
        Friend ReadOnly Property VersionTitle() As String
            Get
                Return ResourceManager.GetString("VersionTitle", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
