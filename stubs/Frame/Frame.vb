' Stand-in for the FDT frame application, the host that loads the communication DTM. It does the
' host's part and no more: it creates the DTM as a frame does (CreateObject on its ProgId), hands
' it itself as the container, makes one host call for each command read from standard input, and
' prints each call's answer ("= ...") and each callback it receives as the container ("> ...").
Imports System.IO
Imports System.Reflection
Imports Jigfdt.Fdt100
Imports Jigfdt.COMInterop

Public Class Frame
    Implements IFdtContainer, IDtmEvents, IFdtActiveX, IFdtTopology

    Private Const DtmProgId As String = "Soltezo.ModbusComm.CommMainImpl"
    Private Const DtmSystemTag As String = "DTM1"

    Private mDtm As Object
    ''' <summary>
    ''' What a command returns that makes no call with a result.
    ''' </summary>
    Private Shared ReadOnly NoResult As New Object()
    ''' <summary>
    ''' Whether the frame grants the DTM's LockDataSet: "lock off" makes it refuse.
    ''' </summary>
    Public LockGranted As Boolean = True
    ''' <summary>
    ''' The child device DTMs the frame plays, by system tag.
    ''' </summary>
    Public ReadOnly Children As New Dictionary(Of String, ChildDtm)
    Private ReadOnly mControls As New Dictionary(Of String, Form)
    Private mInvokeCount As Integer

    Friend Shared Sub Print(ByVal text As String)
        SyncLock GetType(Frame)
            Console.WriteLine(text)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A callback the frame receives as the container.
    ''' </summary>
    Protected Overridable Sub Callback(ByVal name As String, ByVal ParamArray args() As Object)
        Print("> " & name & "(" & String.Join(", ", args) & ")")
    End Sub

#Region "The container's interfaces"
    Public Function GetXmlSchemaPath() As String Implements IFdtContainer.GetXmlSchemaPath
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas") & "\"
    End Function

    Public Function LockDataSet(ByVal systemTag As String) As Boolean Implements IFdtContainer.LockDataSet
        Callback("LockDataSet", systemTag)
        Return LockGranted
    End Function

    Public Function UnlockDataSet(ByVal systemTag As String) As Boolean Implements IFdtContainer.UnlockDataSet
        Callback("UnlockDataSet", systemTag)
        Return True
    End Function

    ''' <summary>
    ''' Returns True and saves nothing, where a frame answers SaveRequest by storing the DTM's data;
    ''' here data reaches a file only through the save command.
    ''' </summary>
    Public Function SaveRequest(ByVal systemTag As String) As Boolean Implements IFdtContainer.SaveRequest
        Callback("SaveRequest", systemTag)
        Return True
    End Function

    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements IDtmEvents.OnApplicationClosed
        Callback("OnApplicationClosed", invokeId)
    End Sub

    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToRelease
        Callback("OnPreparedToRelease", systemTag)
    End Sub

    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements IDtmEvents.OnOnlineStateChanged
        Callback("OnOnlineStateChanged", systemTag, onlineState)
    End Sub

    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToReleaseCommunication
        Callback("OnPreparedToReleaseCommunication", systemTag)
    End Sub

    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements IDtmEvents.OnErrorMessage
        Callback("OnErrorMessage", systemTag, errorMessage.Replace(vbCr, " "))
    End Sub

    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements IDtmEvents.OnProgress
        Callback("OnProgress", systemTag, title, percent, show)
    End Sub

    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements IDtmEvents.OnScanResponse
        Callback("OnScanResponse", invokeId, response)
    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements IDtmEvents.OnParameterChanged
        Callback("OnParameterChanged", systemTag, parameter)
    End Sub

    Public Overridable Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean Implements IFdtActiveX.CloseActiveXControlRequest
        Callback("CloseActiveXControlRequest", invokeId)
        Dim window As Form = mControls(invokeId)
        Dim control As IDtmActiveXControl = CType(window.Controls(0), IDtmActiveXControl)
        mControls.Remove(invokeId)
        window.Invoke(New MethodInvoker(AddressOf window.Close))
        Return control.PrepareToRelease()
    End Function

    Public Function GetDtmForSystemTag(ByVal systemTag As String) As Object Implements IFdtTopology.GetDtmForSystemTag
        Callback("GetDtmForSystemTag", systemTag)
        Return If(Children.ContainsKey(systemTag), Children(systemTag), Nothing)
    End Function

    ''' <summary>
    ''' Releases nothing: the child stays in Children and the same object is handed out again, where
    ''' a frame lets go of the DTM it gave through GetDtmForSystemTag.
    ''' </summary>
    Public Function ReleaseDtmForSystemTag(ByVal systemTag As String) As Boolean Implements IFdtTopology.ReleaseDtmForSystemTag
        Callback("ReleaseDtmForSystemTag", systemTag)
        Return True
    End Function

    Public Function GetParentNodes(ByVal systemTag As String) As String Implements IFdtTopology.GetParentNodes
        Callback("GetParentNodes", systemTag)
        Dim parent As String = If(Children.ContainsKey(systemTag), "<DtmSystemTagList><DtmSystemTag systemTag=""" & DtmSystemTag & """/></DtmSystemTagList>", "")
        Return "<?xml version=""1.0""?><FDT xmlns=""x-schema:DTMSystemTagListSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><DtmParentList>" & parent & "</DtmParentList></FDT>"
    End Function
#End Region

#Region "Commands"
    ''' <summary>
    ''' Creates the DTM as a frame does: the plug-in's assembly is loaded, CreateObject makes the
    ''' class registered under the ProgId, and Environment hands it the container.
    ''' </summary>
    Private Sub Create()
        Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SoltezoModbusComm.dll"))
        mDtm = CreateObject(DtmProgId)
        Print("= " & CType(mDtm, IDtm).Environment(DtmSystemTag, Me))
    End Sub

    ''' <summary>
    ''' The DTM's information document names its device types; InitNew takes the chosen one.
    ''' </summary>
    Public Shared Function DeviceType(ByVal dtm As IDtmInformation, ByVal number As Integer) As String
        Dim info As New XmlDocument()
        info.LoadXml(dtm.GetInformation())
        Dim types As XmlNodeList = info.GetElementsByTagName("DtmDeviceType", "x-schema:FDTDataTypesSchema.xml")
        Return "<FDT xmlns=""x-schema:DTMInitSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" & types(number - 1).OuterXml & "</FDT>"
    End Function

    Private Shared Function FunctionCall(ByVal functionId As String) As String
        Return "<FDT xmlns=""x-schema:DTMFunctionCallSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><FunctionCall functionId=""" & functionId & """/></FDT>"
    End Function

    ''' <summary>
    ''' What a frame's parameter editor does: the variable's value in the DTM's document is changed
    ''' (and, given a data type, its type), and the whole document goes back through SetParameters.
    ''' </summary>
    Private Function SetParameter(ByVal name As String, ByVal value As String, ByVal dataType As String) As Boolean
        Dim doc As New XmlDocument()
        doc.LoadXml(CType(mDtm, IDtmParameter).GetParameters(""))
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("fdt", "x-schema:FDTDataTypesSchema.xml")
        Dim valueElement As XmlElement = CType(doc.SelectSingleNode("//fdt:DtmVariable[@name='" & name & "']/fdt:Value/fdt:Variant", ns), XmlElement)
        If dataType IsNot Nothing Then valueElement.SetAttribute("dataType", dataType)
        Dim data As XmlElement = CType(valueElement.FirstChild, XmlElement)
        Select Case data.LocalName
            Case "NumberData" : data.SetAttribute("number", value)
            Case "StringData" : data.SetAttribute("string", value)
            Case "EnumeratorVariable" : CType(data.SelectSingleNode("fdt:Variable/fdt:EnumeratorEntry", ns), XmlElement).SetAttribute("index", value)
        End Select
        Return CType(mDtm, IDtmParameter).SetParameters("", doc.OuterXml)
    End Function

    Private Sub Persist(ByVal fileName As String, ByVal save As Boolean)
        Using file As Stream = If(save, System.IO.File.Create(fileName), System.IO.File.OpenRead(fileName))
            If save Then
                CType(mDtm, UCOMIPersistStreamInit).Save(New FileStream(file), True)
            Else
                CType(mDtm, UCOMIPersistStreamInit).Load(New FileStream(file))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The DTM's channel, where the frame links and connects the child device DTMs.
    ''' </summary>
    Private Function Channel() As Object
        For Each first As IFdtChannel In CType(mDtm, IDtmChannel).GetChannels()
            Return first
        Next
        Return Nothing
    End Function

    Private Function NextInvokeId() As String
        mInvokeCount += 1
        Return "invoke" & mInvokeCount
    End Function

    ''' <summary>
    ''' A communication frame of the channel's protocol holding one request element.
    ''' </summary>
    Public Shared Function CommunicationFrame(ByVal request As String) As String
        Return "<FDT xmlns=""x-schema:HITModbusCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:mb=""x-schema:HITModbusAddressSchema.xml"" xmlns:fdtparam=""x-schema:DTMParameterSchema.xml"">" & request & "</FDT>"
    End Function

    Private Function Connect(ByVal child As ChildDtm) As Object
        Dim protocols As String = CType(Channel(), IFdtCommunication).GetSupportedProtocols()
        Dim protocolId As String = Text.RegularExpressions.Regex.Match(protocols, "busCategory=""([^""]*)""").Groups(1).Value
        Return CType(Channel(), IFdtCommunication).ConnectRequest(child, NextInvokeId(), protocolId, child.ConnectFrame())
    End Function

    ''' <summary>
    ''' Sends a request element, such as <ReadHoldingRegistersReq startAddress="1" quantity="2"/>,
    ''' as a transaction of the child's.
    ''' </summary>
    Private Function Transaction(ByVal child As ChildDtm, ByVal request As String) As Object
        Return CType(Channel(), IFdtCommunication).TransactionRequest(NextInvokeId(), child.RequestFrame(request))
    End Function

    ''' <summary>
    ''' Shows a window on a thread of its own, as the frame's user interface does.
    ''' </summary>
    Private Shared Function ShowWindow(ByVal title As String, ByVal content As Control) As Form
        Dim window As New Form With {.Text = title, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
        Dim shown As New Threading.ManualResetEvent(False)
        Dim thread As New Threading.Thread(
            Sub()
                window.Controls.Add(content)
                AddHandler window.Shown, Sub() shown.Set()
                Application.Run(window)
            End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        shown.WaitOne()
        Return window
    End Function

    ''' <summary>
    ''' Hosts a function's ActiveX control: created from the ProgId the DTM names, and handed the DTM.
    ''' </summary>
    Private Function OpenActiveX(ByVal functionId As String) As Object
        Dim progId As String = CType(mDtm, IDtmActiveXInformation).GetActiveXProgId(FunctionCall(functionId))
        Dim control As Object = CreateObject(progId)
        Dim invokeId As String = NextInvokeId()
        CType(control, IDtmActiveXControl).Init(CType(mDtm, IDtm), FunctionCall(functionId), invokeId)
        mControls(invokeId) = ShowWindow(progId, CType(control, Control))
        Return invokeId
    End Function

    ''' <summary>
    ''' What the user does in the window opened last.
    ''' </summary>
    Private Shared Sub UseWindow(ByVal name As String, ByVal value As String)
        Use(Application.OpenForms(Application.OpenForms.Count - 1), name, value)
    End Sub

    ''' <summary>
    ''' What the user does in a window: types a value into the field of this name, or, with no
    ''' value, clicks the button of this name.
    ''' </summary>
    Public Shared Sub Use(ByVal window As Control, ByVal name As String, Optional ByVal value As String = Nothing)
        window.Invoke(New MethodInvoker(
            Sub()
                Dim field As Control = window.Controls.Find(name, True)(0)
                If value Is Nothing Then
                    CType(field, Button).PerformClick()
                Else
                    field.Text = value
                End If
            End Sub))
    End Sub

    Private Shared Sub Screenshot(ByVal fileName As String)
        Dim window As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        window.Invoke(New MethodInvoker(
            Sub()
                window.Refresh()
                Application.DoEvents()
                Using picture As New Drawing.Bitmap(window.Width, window.Height)
                    Using screen As Drawing.Graphics = Drawing.Graphics.FromImage(picture)
                        screen.CopyFromScreen(window.Location, Drawing.Point.Empty, window.Size)
                    End Using
                    picture.Save(fileName, Drawing.Imaging.ImageFormat.Png)
                End Using
            End Sub))
    End Sub

    Private Function Execute(ByVal words As String()) As Object
        Dim arg As Func(Of Integer, String) = Function(i) If(words.Length > i, words(i), Nothing)
        Select Case words(0)
            Case "create" : Create() : Return NoResult
            Case "info" : Return CType(mDtm, IDtmInformation).GetInformation()
            Case "initnew" : Return CType(mDtm, IDtm).InitNew(DeviceType(CType(mDtm, IDtmInformation), CInt(arg(1))))
            Case "channels"
                For Each channel As IFdtChannel In CType(mDtm, IDtmChannel).GetChannels()
                    Print("  channel " & channel.GetChannelPath())
                Next
                Return NoResult
            Case "getparams" : Return CType(mDtm, IDtmParameter).GetParameters(If(arg(1), ""))
            Case "setparam" : Return SetParameter(arg(1), arg(2), arg(3))
            Case "lock" : LockGranted = (arg(1) = "on") : Return NoResult
            Case "functions" : Return CType(mDtm, IDtm).GetFunctions("")
            Case "activexguid" : Return CType(mDtm, IDtmActiveXInformation).GetActiveXGuid(FunctionCall(arg(1)))
            Case "activexprogid" : Return CType(mDtm, IDtmActiveXInformation).GetActiveXProgId(FunctionCall(arg(1)))
            Case "status" : Return CType(mDtm, IDtmOnlineDiagnosis).GetDeviceStatus()
            Case "language" : Return CType(mDtm, IDtm).SetLanguage(CInt(arg(1)))
            Case "config" : Return CType(mDtm, IDtm).Config("")
            Case "privatedialog" : Return CType(mDtm, IDtm).PrivateDialogEnabled(CBool(arg(1)))
            Case "online" : Return CType(mDtm, IDtm).SetCommunication(Nothing)
            Case "prepareoffline" : Return CType(mDtm, IDtm).PrepareToReleaseCommunication()
            Case "offline" : Return CType(mDtm, IDtm).ReleaseCommunication()
            Case "save" : Persist(arg(1), True) : Return NoResult
            Case "load" : Create() : Persist(arg(1), False) : Return NoResult
            Case "preparedelete" : Return CType(mDtm, IDtm).PrepareToDelete()
            Case "release" : Return CType(mDtm, IDtm).PrepareToRelease()
            Case "child" : Children(arg(1)) = New ChildDtm(arg(1), words.Skip(2).ToArray()) : Return NoResult
            Case "address" : Children(arg(1)).Address = words.Skip(2).ToArray() : Return NoResult
            Case "validateaddchild" : Return CType(Channel(), IFdtChannelSubTopology).ValidateAddChild(arg(1))
            Case "addchild" : CType(Channel(), IFdtChannelSubTopology).OnAddChild(arg(1)) : Return NoResult
            Case "validateremovechild" : Return CType(Channel(), IFdtChannelSubTopology).ValidateRemoveChild(arg(1))
            Case "removechild" : CType(Channel(), IFdtChannelSubTopology).OnRemoveChild(arg(1)) : Return NoResult
            Case "childchanged" : CType(mDtm, IFdtEvents).OnChildParameterChanged(arg(1)) : Return NoResult
            Case "protocols" : Return CType(Channel(), IFdtCommunication).GetSupportedProtocols()
            Case "connect" : Return Connect(Children(arg(1)))
            Case "transaction" : Return Transaction(Children(arg(1)), String.Join(" ", words.Skip(2)))
            Case "disconnect" : Return CType(Channel(), IFdtCommunication).DisconnectRequest(NextInvokeId(), Children(arg(1)).RequestFrame("<DisconnectRequest/>"))
            Case "abort" : CType(Channel(), IFdtCommunication).Abort(Children(arg(1)).RequestFrame("<Abort/>")) : Return NoResult
            Case "scan" : Return CType(Channel(), IFdtChannelSubTopology).ScanRequest(If(arg(1), "scan"))
            Case "activex" : Return OpenActiveX(arg(1))
            Case "application" : Return CType(mDtm, IDtmApplication).StartApplication(NextInvokeId(), FunctionCall(arg(1)), If(arg(2), ""))
            Case "invoke" : Return CType(mDtm, IDtm).InvokeFunctionRequest(NextInvokeId(), FunctionCall(arg(1)))
            Case "exit" : Return CType(mDtm, IDtmApplication).ExitApplication(arg(1))
            Case "dialog" : UseWindow(arg(1), If(words.Length > 2, String.Join(" ", words.Skip(2)), Nothing)) : Return NoResult
            Case "screenshot" : Screenshot(arg(1)) : Return NoResult
            Case "wait" : Threading.Thread.Sleep(CInt(If(arg(1), "1000"))) : Return NoResult
            Case "call" : Return CallByName(mDtm, arg(1), CallType.Method, words.Skip(2).ToArray())
            Case Else : Throw New ArgumentException("unknown command " & words(0))
        End Select
    End Function
#End Region

    Public Shared Sub Main()
        Dim frame As New Frame()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 0 AndAlso Not words(0).StartsWith("#") Then
                Print("< " & line)
                Try
                    Dim result As Object = frame.Execute(words)
                    If result IsNot NoResult Then Print("= " & If(result Is Nothing, "Nothing", result.ToString()))
                Catch ex As Exception
                    Dim inner As Exception = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                    Print("! " & inner.GetType().FullName & ": " & inner.Message)
                End Try
            End If
            line = Console.ReadLine()
        End While
        ' Answers that are still on their way when the input ends are let in.
        Threading.Thread.Sleep(1000)
    End Sub
End Class
