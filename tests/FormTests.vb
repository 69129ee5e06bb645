Imports DragonControls

''' <summary>
''' The main window's jobs, driven through its controls on the device stand-in.
''' </summary>
<Collection("Device")>
Public Class FormTests

    <Fact>
    Public Sub StartConnectsAndTakesTheRange()

        Dim form As frmMain = Nothing
        ' Sent swaps standard error only while the lambda runs, so form is assigned inside it and
        ' only the commands sent during loading are captured.
        Dim commands() As String = Sent(Sub() form = ShowForm())

        Assert.Equal({"Pa 0.0 0 0", "Si 5", "Te"}, commands.Take(3))
        Assert.Equal("100 µm", form.Controls("lblMaxPosition").Text)
        Assert.Equal(100.0, CType(form.Controls("txtPosition"), dragonText).Maximum)
        Assert.Equal(100.0, CType(form.Controls("vsbPosition"), dragonVSB).Maximum)
        form.Close()

    End Sub

    <Fact>
    Public Sub MissingDeviceShowsTheBoxAndStopsLoading()

        Dim boxes As New List(Of String)
        Dim closer As New Timer With {.Interval = 200}
        ' The tick runs only while messages are pumped, which here happens inside form.Show while
        ' the box waits. It records and closes each window that has the box's title.
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Text = "Garvodor Piezo Not Found").ToList()
                                        boxes.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub

        Environment.SetEnvironmentVariable("FTDI_DEVICES", "")
        Dim form As New frmMain
        Dim label As Control = form.Controls("lblMaxPosition")
        closer.Start()
        form.Show()
        closer.Dispose()

        Assert.Single(boxes)
        Assert.Equal("1000 µm", label.Text)

    End Sub

    <Fact>
    Public Sub TimerShowsThePositionWithoutSendingIt()

        Dim form As frmMain = ShowForm()

        OpenPiezo().MovePiezoAbsolute(0, 37)
        Dim commands() As String = Sent(Sub() Pump(400))

        Assert.NotEmpty(commands)
        Assert.All(commands, Sub(c) Assert.Equal("Pt", c))
        Assert.Equal(37.0, CType(form.Controls("vsbPosition"), dragonVSB).Value)
        Assert.Equal(37.0, CType(form.Controls("txtPosition"), dragonText).Value)
        form.Close()

    End Sub

    <Fact>
    Public Sub ScrollBarArrowMovesByTheSmallChange()

        Dim form As frmMain = ShowForm()
        Dim bar As dragonVSB = CType(form.Controls("vsbPosition"), dragonVSB)

        OpenPiezo().MovePiezoAbsolute(0, 20)
        Pump(200)
        ' y = Height - 7 falls in the bottom arrow's band, the last Width pixels, whenever the bar
        ' is at least 8 wide. That arrow adds SmallChange unless Flip is set, so 20 becoming 30
        ' means a SmallChange of 10. The Pump above lets the timer put 20 on the bar first, since
        ' the step starts from the bar's own Value.
        Raise(bar, "MouseDown", New MouseEventArgs(MouseButtons.Left, 1, 7, bar.Height - 7, 0))
        Raise(bar, "MouseUp", New MouseEventArgs(MouseButtons.Left, 1, 7, bar.Height - 7, 0))

        Assert.Equal(30.0, OpenPiezo().ReadPiezoPosition())
        form.Close()

    End Sub

    <Fact>
    Public Sub PositionBoxMovesToTheTypedValueAndSteps()

        Dim form As frmMain = ShowForm()
        Dim box As Control = form.Controls("txtPosition")

        ' Enter validates the box: the text parses under the invariant culture that ShowForm set,
        ' and AfterValidate lets the form move to 42.
        TypeAndEnter(box, "42")
        Assert.Equal(42.0, OpenPiezo().ReadPiezoPosition())

        ' The Up button adds StepSize to the box's value, so 52 means the position box steps by 10
        ' until txtStepSize changes it.
        CType(box.Controls.Find("Up", True)(0), Button).PerformClick()
        Assert.Equal(52.0, OpenPiezo().ReadPiezoPosition())
        form.Close()

    End Sub

    <Fact>
    Public Sub PositionIsClampedToTheRange()

        Dim form As frmMain = ShowForm()

        Assert.Equal({"Pt 100"}, Sent(Sub() form.Position = 120))
        Assert.Equal({"Pt 0"}, Sent(Sub() form.Position = -5))
        form.Close()

    End Sub

    <Fact>
    Public Sub StepSizeSetsTheBarAndBoxSteps()

        Dim form As frmMain = ShowForm()
        Dim bar As dragonVSB = CType(form.Controls("vsbPosition"), dragonVSB)

        TypeAndEnter(form.Controls("txtStepSize"), "2")

        Assert.Equal(2.0, bar.SmallChange)
        Assert.Equal(5.0, bar.LargeChange)
        Assert.Equal(2.0, CType(form.Controls("txtPosition"), dragonText).StepSize)
        form.Close()

    End Sub

    <Fact>
    Public Sub AnalogModeDisablesInputsAndBlocksMoves()

        Dim form As frmMain = ShowForm()
        Dim check As Control = form.Controls("chkAnalogMode")

        ' Raising Click on a CheckBox toggles Checked under AutoCheck. The first call turns analog
        ' mode on and the second turns it off.
        Assert.Equal({"Si 7"}, Sent(Sub() Raise(check, "Click", EventArgs.Empty)))
        Assert.False(form.Controls("vsbPosition").Enabled)
        Assert.False(form.Controls("txtPosition").Enabled)
        Assert.False(form.Controls("txtStepSize").Enabled)
        ' While analog mode is on, setting Position sends no command at all.
        Assert.Empty(Sent(Sub() form.Position = 30))

        Assert.Equal({"Si 5"}, Sent(Sub() Raise(check, "Click", EventArgs.Empty)))
        Assert.True(form.Controls("txtPosition").Enabled)
        Assert.Equal({"Pt 30"}, Sent(Sub() form.Position = 30))
        form.Close()

    End Sub

    <Fact>
    Public Sub CloseStopsTheTimerAndClosesTheDevice()

        Dim form As frmMain = ShowForm()
        ' The form's handle is read from its private field so that the closed handle itself can be
        ' checked.
        Dim piezo As clsPiezo = CType(GetType(frmMain).GetField("m_oPiezo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), clsPiezo)

        form.Close()

        Assert.Empty(Sent(Sub() Pump(300)))
        piezo.Get_USB_Device_Queue_Status()
        Assert.Equal(FT_STATUS.FT_INVALID_HANDLE, piezo.FT_Status)

    End Sub

End Class
