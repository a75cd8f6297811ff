''' <summary>
''' The function dialogs, driven as the frame drives them: as ActiveX controls in the frame's
''' window, and as the DTM's own application windows. Needs a display (Xvfb).
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Each test gets a new TestFrame. It records the calls the DTM makes on its frame, which
    ''' Called and WaitFor read back.
    ''' </summary>
    Private ReadOnly mFrame As New TestFrame()

    Private Shared Function FunctionCall(ByVal functionId As Integer) As String
        ' The functionId chooses which dialog the DTM opens. The same call text goes to both
        ' GetActiveXProgId and Init.
        Return "<FDT xmlns=""x-schema:DTMFunctionCallSchema.xml""><FunctionCall functionId=""" & functionId & """/></FDT>"
    End Function

    ''' <summary>
    ''' The control the frame creates from the DTM's ProgId, initialized and shown in its window.
    ''' </summary>
    Private Shared Function ActiveX(ByVal dtm As CommMainImpl, ByVal functionId As Integer) As Control
        ' The control is made the way the frame makes it: the DTM names a ProgId, and CreateObject
        ' builds the control through COM.
        Dim control As Control = CType(CreateObject(dtm.GetActiveXProgId(FunctionCall(functionId))), Control)
        ' "ax" is the invoke id. It comes back in the CloseActiveXControlRequest that a successful
        ' OK sends.
        Assert.True(CType(control, Jigfdt.Fdt100.IDtmActiveXControl).Init(dtm, FunctionCall(functionId), "ax"))
        Dim window As New Form()
        window.Controls.Add(control)
        ' Showing the window gives the control a handle, so its child controls can be found and
        ' driven.
        window.Show()
        Return control
    End Function

    Private Shared Function Message(ByVal dialog As Control) As String
        ' Searches all nested controls for one named "Message". It throws if the dialog has none.
        Return dialog.Controls.Find("Message", True)(0).Text
    End Function

    <Fact>
    Public Sub SerialLineSettingsAreWrittenOnOkOnly()
        ' NewDtm(2) gives a DTM with a serial channel, the same as SerialChannelTests uses.
        Dim dtm As CommMainImpl = mFrame.NewDtm(2)
        Dim dialog As Control = ActiveX(dtm, 1)
        ' 20000 is refused. The message names the field, and no close request is sent because
        ' nothing was written.
        Use(dialog, "ResponseTimeout", "20000")
        Use(dialog, "OK")
        Assert.Contains("ResponseTimeout", Message(dialog))
        Assert.Null(mFrame.Called("CloseActiveXControlRequest"))
        Use(dialog, "ResponseTimeout", "2500")
        Use(dialog, "Parity", "Even")
        Use(dialog, "OK")
        ' The accepted timeout is stored as an unsigned number, and the parity choice "Even" is
        ' stored as 2.
        Assert.Equal(CObj(2500UI), dtm.Parameter.GetValue("ResponseTimeout"))
        Assert.Equal(CObj(2UI), dtm.Parameter.GetValue("Parity"))
        ' A successful OK writes the parameters, asks the frame to close the control under its
        ' invoke id, and reports the change.
        Assert.Equal("CloseActiveXControlRequest|ax", mFrame.Called("CloseActiveXControlRequest"))
        Assert.NotNull(mFrame.Called("OnParameterChanged"))
        ' A new dialog on the same DTM: Cancel discards the 19200, so Baudrate keeps its starting
        ' value 9600.
        dialog = ActiveX(dtm, 1)
        Use(dialog, "Baudrate", "19200")
        Use(dialog, "Cancel")
        Assert.Equal(CObj(9600UI), dtm.Parameter.GetValue("Baudrate"))
    End Sub

    <Fact>
    Public Sub TcpSettingsCheckTheirRanges()
        Dim dtm As CommMainImpl = mFrame.NewDtm(3)
        Dim dialog As Control = ActiveX(dtm, 4)
        ' Each row gives a field, a bad value, the text the message must contain, and a good
        ' value. The good value is put back before the next row, so only one field fails per OK.
        Dim checks As String(,) = {{"ConnectTimeout", "31", "between 1 and 30", "20"}, {"KeepAliveInterval", "1", "between 2 and 100", "20"}, {"IpAddress", "300.1.1.1", "IpAddress", "127.0.0.1"},
                                   {"ScanStartIP", "1::2::3", "ScanStartIP", "fe80::1:2"}, {"ScanEndIP", "1:2:3:4:5:6:7:8:9", "ScanEndIP", "fe80::1:ff"}}
        For index As Integer = 0 To checks.GetLength(0) - 1
            Use(dialog, checks(index, 0), checks(index, 1))
            Use(dialog, "OK")
            Assert.Contains(checks(index, 2), Message(dialog))
            Use(dialog, checks(index, 0), checks(index, 3))
        Next
        ' No refused OK wrote anything, so ConnectTimeout still has its starting value 3.
        Assert.Equal(CObj(3UI), dtm.Parameter.GetValue("ConnectTimeout"))
        ' With every field valid, this OK stores all the restored values. The ENABLE choice is
        ' stored as 1.
        Use(dialog, "KeepAliveEnable", "ENABLE")
        Use(dialog, "OK")
        Assert.Equal(CObj(20UI), dtm.Parameter.GetValue("ConnectTimeout"))
        Assert.Equal(CObj(20UI), dtm.Parameter.GetValue("KeepAliveInterval"))
        Assert.Equal(CObj(1UI), dtm.Parameter.GetValue("KeepAliveEnable"))
        Assert.Equal("127.0.0.1", dtm.Parameter.GetValue("IpAddress"))
        Assert.Equal("fe80::1:2", dtm.Parameter.GetValue("ScanStartIP"))
    End Sub

    <Fact>
    Public Sub StationNumberIsWrittenToTheChildInItsApplicationWindow()
        Dim dtm As CommMainImpl = mFrame.NewDtm(1)
        ' A USB child with tag "c1" and station number "1". It is registered with the frame so the
        ' DTM can look it up by tag.
        Dim child As New TestChild("c1", "usb", "6699/1/000000000001", "1", "A55A")
        mFrame.Children("c1") = child
        ' Adding the child to the DTM's first channel links it, so the application window can list
        ' it.
        CType(dtm.GetChannels().Cast(Of Object).First(), Jigfdt.Fdt100.IFdtChannelSubTopology).OnAddChild("c1")
        Assert.True(dtm.StartApplication("app", FunctionCall(2), "Station number"))
        ' The application window is not returned by StartApplication, so it is taken as the form
        ' opened last.
        Dim window As Form = Application.OpenForms.Cast(Of Form).Last()
        ' 300 is refused, and the child's station number part stays "1".
        Use(window, "SlaveAddress", "300")
        Use(window, "OK")
        Assert.Equal("1", child.Address(2))
        Use(window, "SlaveAddress", "5")
        Use(window, "OK")
        Assert.Equal("5", child.Address(2))
        ' The accepted 5 goes into the child's own parameter document, not only into its address
        ' list.
        Assert.Contains("slaveAddress=""5""", child.GetParameters("FDT"))
        ' The window closes after the accepted OK, and the frame is told under the invoke id
        ' "app".
        Assert.Equal("OnApplicationClosed|app", mFrame.WaitFor("OnApplicationClosed"))
    End Sub

    <Fact>
    Public Sub ExitApplicationClosesTheWindow()
        Dim dtm As CommMainImpl = mFrame.NewDtm(2)
        ' Function 1 can be opened through InvokeFunctionRequest as well as StartApplication. This
        ' test then starts a second application, which returns False.
        Assert.True(dtm.InvokeFunctionRequest("app", FunctionCall(1)))
        Assert.False(dtm.StartApplication("other", FunctionCall(4), ""))
        ' ExitApplication closes the window for that invoke id, and the frame gets
        ' OnApplicationClosed.
        Assert.True(dtm.ExitApplication("app"))
        Assert.Equal("OnApplicationClosed|app", mFrame.WaitFor("OnApplicationClosed"))
    End Sub

End Class
