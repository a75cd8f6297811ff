''' <summary>
''' What the three function dialogs share: a row of labelled fields for settings, a message line,
''' and OK and Cancel. A dialog opens either as an ActiveX control the frame hosts (Init), asking
''' the frame to close it through its ActiveXControlClosingHandler, or as the DTM's own
''' application window (DtmFunction.StartFunction), whose closing its ApplicationClosedHandler
''' reports. OK writes the settings when they are all valid; Cancel writes nothing.
''' </summary>
Public MustInherit Class FunctionDialog
    Inherits UserControl
    Implements Jigfdt.Fdt100.IDtmActiveXControl

    Private ReadOnly mRows As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
    Private ReadOnly mButtons As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
    Private ReadOnly mMessage As New Label With {.Name = "Message", .AutoSize = True, .MaximumSize = New Drawing.Size(240, 0), .ForeColor = Drawing.Color.DarkRed}
    Private mCommMainImpl As CommMainImpl
    Private mInvokeId As String
    Private mIsActiveX As Boolean

    Protected Sub New()
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim ok As New Button With {.Name = "OK", .Text = "OK"}
        Dim cancel As New Button With {.Name = "Cancel", .Text = "Cancel"}
        AddHandler ok.Click, AddressOf Accept
        AddHandler cancel.Click, Sub(sender, e) CloseDialog()
        mButtons.Controls.AddRange({ok, cancel, mMessage})
        Controls.Add(mRows)
    End Sub

    Protected ReadOnly Property CommMain() As CommMainImpl
        Get
            Return mCommMainImpl
        End Get
    End Property

    ''' <summary>
    ''' Opens the dialog for a DTM, as its application window or as an ActiveX control.
    ''' </summary>
    Friend Sub Open(ByVal commMain As CommMainImpl, ByVal invokeId As String, ByVal isActiveX As Boolean)
        mCommMainImpl = commMain
        mInvokeId = invokeId
        mIsActiveX = isActiveX
        ShowSettings()
        mRows.Controls.Add(mButtons)
        mRows.SetColumnSpan(mButtons, 2)
    End Sub

    Public Function Init(ByVal dtm As Jigfdt.Fdt100.IDtm, ByVal functionCall As String, ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IDtmActiveXControl.Init
        Open(CType(dtm, CommMainImpl), invokeId, True)
        Return True
    End Function

    Public Function PrepareToRelease() As Boolean Implements Jigfdt.Fdt100.IDtmActiveXControl.PrepareToRelease
        Return True
    End Function

    Protected Function AddField(Of T As Control)(ByVal name As String, ByVal label As String, ByVal field As T) As T
        field.Name = name
        field.Width = 200
        mRows.Controls.Add(New Label With {.Text = label, .AutoSize = True, .Anchor = AnchorStyles.Left})
        mRows.Controls.Add(field)
        Return field
    End Function

    Protected Shared Function AddItems(ByVal box As ComboBox, ByVal items As IEnumerable(Of String)) As ComboBox
        box.Items.AddRange(items.Cast(Of Object).ToArray())
        Return box
    End Function

    ''' <summary>
    ''' A whole number within first and last from text; shows message and gives Nothing when the
    ''' text is not one.
    ''' </summary>
    Protected Function NumberIn(ByVal text As String, ByVal first As Integer, ByVal last As Integer, ByVal message As String) As Integer?
        Dim number As Integer
        If Integer.TryParse(text, number) AndAlso number >= first AndAlso number <= last Then Return number
        ShowMessage(message)
        Return Nothing
    End Function

    ''' <summary>
    ''' A number within the range of the DTM's parameter of this name.
    ''' </summary>
    Protected Function ParameterNumber(ByVal name As String, ByVal text As String, ByVal message As String) As Integer?
        Dim attribute As ParameterAttribute = CommMain.Parameter.GetParameterAttribute(name)
        Return NumberIn(text, CInt(attribute.LowerRange), CInt(attribute.UpperRange), message)
    End Function

    Protected Sub ShowMessage(ByVal text As String)
        mMessage.Text = text
    End Sub

    ''' <summary>
    ''' Fills the fields from the current settings.
    ''' </summary>
    Protected MustOverride Sub ShowSettings()

    ''' <summary>
    ''' Checks the fields and writes them; False, with the message shown, when one is not valid.
    ''' </summary>
    Protected MustOverride Function WriteSettings() As Boolean

    Friend MustOverride Sub RaiseActiveXControlClosing(ByVal args As ApplicationEventArgs)
    Friend MustOverride Sub RaiseApplicationClosed(ByVal args As ApplicationEventArgs)

    Friend Function ClosingArgs() As ApplicationEventArgs
        Return New ApplicationEventArgs With {.InvokeId = mInvokeId, .IDtmPtr = mCommMainImpl}
    End Function

    Private Sub Accept(ByVal sender As Object, ByVal e As EventArgs)
        If WriteSettings() Then CloseDialog()
    End Sub

    Private Sub CloseDialog()
        If mIsActiveX Then
            RaiseActiveXControlClosing(ClosingArgs())
        Else
            FindForm().Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes variant values of the DTM's parameters and tells the frame they changed.
    ''' </summary>
    Protected Sub WriteParameters(ByVal values As IDictionary(Of String, Object))
        For Each value As KeyValuePair(Of String, Object) In values
            CommMain.Parameter.SetValue(value.Key, value.Value)
        Next
        CommMain.Parameter.NotifyChanged()
    End Sub

End Class
