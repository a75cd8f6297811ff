Imports System.Xml

''' <summary>
''' The DTM's functions document (GetFunctions) and the functions it starts: 1 serial line
''' settings ("SerialCommParameterize"), 2 station number, 4 TCP settings ("TcpParameterize").
''' Only the attributes set through SetFunctionAttribute are saved with the DTM: Init reads the
''' document afresh and InitAfterPreload puts the saved attributes back on it.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
Friend Class DtmFunction
    Implements IDisposable

    <NonSerialized()> Private mCommMainImpl As CommMainImpl
    <NonSerialized()> Private mDocument As XmlDocument
    <NonSerialized()> Private mWindows As New Dictionary(Of String, Form)
    Private mAttributes As New Dictionary(Of String, FunctionAttribute)

    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
    End Sub

    Friend WriteOnly Property CommMain() As CommMainImpl
        Set(ByVal value As CommMainImpl)
            mCommMainImpl = value
        End Set
    End Property

    Friend Sub Init()
        mWindows = New Dictionary(Of String, Form)
        mDocument = New XmlDocument()
        mDocument.LoadXml(DocTemplate.ReadXmlTextFile(My.Resources.FunctionXmlTemplate))
    End Sub

    Friend Sub InitAfterPreload()
        For Each saved As KeyValuePair(Of String, FunctionAttribute) In mAttributes
            WriteAttribute(saved.Key, saved.Value)
        Next
    End Sub

    Friend Function GetXmlDocument() As String
        Return mDocument.OuterXml
    End Function

    ''' <summary>
    ''' The function element of this name, or of this function id; Nothing when there is none.
    ''' </summary>
    Private Function FindFunction(ByVal attributeName As String, ByVal value As String) As XmlElement
        For Each element As XmlElement In mDocument.GetElementsByTagName("Function", mDocument.DocumentElement.NamespaceURI)
            If element.GetAttribute(attributeName) = value Then Return element
        Next
        Return Nothing
    End Function

    Friend Function GetFunctionAttribute(ByVal name As String, ByRef attr As FunctionAttribute) As Boolean
        Dim element As XmlElement = FindFunction("name", name)
        If element Is Nothing Then Return False
        attr.Enabled = Byte.Parse(element.GetAttribute("enabled"))
        attr.Hidden = Byte.Parse(element.GetAttribute("hidden"))
        Return True
    End Function

    Friend Function SetFunctionAttribute(ByVal name As String, ByVal attr As FunctionAttribute) As Boolean
        If Not WriteAttribute(name, attr) Then Return False
        mAttributes(name) = attr
        Return True
    End Function

    Private Function WriteAttribute(ByVal name As String, ByVal attr As FunctionAttribute) As Boolean
        Dim element As XmlElement = FindFunction("name", name)
        If element Is Nothing Then Return False
        element.SetAttribute("enabled", attr.Enabled.ToString())
        element.SetAttribute("hidden", attr.Hidden.ToString())
        Return True
    End Function

    ''' <summary>
    ''' The dialog of a function, as GetActiveXProgId names it.
    ''' </summary>
    Friend Shared Function NewDialog(ByVal functionId As Integer) As FunctionDialog
        Select Case functionId
            Case 1 : Return New SerialParamSetting()
            Case 2 : Return New SlaveAddressSetting()
            Case 4 : Return New TcpParamSetting()
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Opens an enabled function's dialog as the DTM's own application window, on a thread of
    ''' its own. Its closing, by the user or by StopFunction, is reported through the dialog's
    ''' ApplicationClosedHandler.
    ''' </summary>
    Friend Function StartFunction(ByVal invokeId As String, ByVal functionId As Integer) As Boolean
        Dim element As XmlElement = FindFunction("functionId", functionId.ToString())
        If element Is Nothing OrElse element.GetAttribute("enabled") <> "1" OrElse mWindows.ContainsKey(invokeId) Then Return False
        Dim dialog As FunctionDialog = NewDialog(functionId)
        Dim shown As New Threading.ManualResetEvent(False)
        Dim window As New Threading.Thread(
            Sub()
                Dim form As New Form With {.Text = element.GetAttribute("descriptor"), .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                dialog.Open(mCommMainImpl, invokeId, False)
                form.Controls.Add(dialog)
                AddHandler form.FormClosed,
                    Sub()
                        SyncLock mWindows
                            mWindows.Remove(invokeId)
                        End SyncLock
                        dialog.RaiseApplicationClosed(dialog.ClosingArgs())
                    End Sub
                AddHandler form.Shown, Sub() shown.Set()
                SyncLock mWindows
                    mWindows(invokeId) = form
                End SyncLock
                Application.Run(form)
            End Sub)
        window.SetApartmentState(Threading.ApartmentState.STA)
        window.IsBackground = True
        window.Start()
        shown.WaitOne()
        Return True
    End Function

    ''' <summary>
    ''' Closes the application window a function was started in.
    ''' </summary>
    Friend Sub StopFunction(ByVal invokeId As String)
        Dim form As Form = Nothing
        SyncLock mWindows
            mWindows.TryGetValue(invokeId, form)
        End SyncLock
        If form IsNot Nothing Then form.Invoke(New MethodInvoker(AddressOf form.Close))
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dim invokeIds As String()
        SyncLock mWindows
            invokeIds = mWindows.Keys.ToArray()
        End SyncLock
        For Each invokeId As String In invokeIds
            StopFunction(invokeId)
        Next
    End Sub

End Class
