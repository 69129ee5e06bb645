''' <summary>
''' The device stand-in is one controller for the whole run, so the tests that use it run one at a
''' time.
''' </summary>
<CollectionDefinition("Device", DisableParallelization:=True)>
Public Class DeviceCollection
End Class

Public Module Device

    ''' <summary>
    ''' Runs action and returns the commands that the device stand-in received meanwhile.
    ''' </summary>
    Public Function Sent(ByVal action As Action) As String()

        Dim log As New IO.StringWriter
        Dim previous As IO.TextWriter = Console.Error

        Console.SetError(log)

        Try
            action()
        Finally
            Console.SetError(previous)
        End Try

        Return log.ToString().Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

    End Function

    ''' <summary>
    ''' Attaches PIEZO_0 and fixes the culture that the command texts are written in.
    ''' </summary>
    Private Sub Attach()

        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Environment.SetEnvironmentVariable("FTDI_DEVICES", "PIEZO_0")

    End Sub

    ''' <summary>
    ''' A clsPiezo over USB on PIEZO_0, opened as frmMain_Load opens it.
    ''' </summary>
    Public Function OpenPiezo() As clsPiezo

        Attach()

        Dim piezo As New clsPiezo(PiezoType.USB, 0, 0, 0, 0, 0)
        piezo.Open_USB_Device_By_Description("PIEZO_0")
        Return piezo

    End Function

    ''' <summary>
    ''' Shows the main window as the program does, with PIEZO_0 attached.
    ''' </summary>
    Public Function ShowForm() As frmMain

        Attach()

        Dim form As New frmMain
        form.Show()
        Pump(50)
        Return form

    End Function

    ''' <summary>
    ''' Handles the window's messages and timer ticks for the given time.
    ''' </summary>
    Public Sub Pump(ByVal milliseconds As Integer)

        Dim watch As Stopwatch = Stopwatch.StartNew()

        Do While watch.ElapsedMilliseconds < milliseconds
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop

    End Sub

    ''' <summary>
    ''' Delivers a user's input event to a control through its On... method, as the window system
    ''' does: SendKeys needs an active window, which Xvfb without a window manager never has.
    ''' </summary>
    Public Sub Raise(ByVal target As Control, ByVal eventName As String, ByVal e As EventArgs)

        Dim handler As Reflection.MethodInfo = GetType(Control).GetMethod("On" & eventName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        handler.Invoke(target, New Object() {e})

    End Sub

    ''' <summary>
    ''' Types text into a dragonText's box and presses Enter.
    ''' </summary>
    Public Sub TypeAndEnter(ByVal target As Control, ByVal text As String)

        Dim box As TextBox = target.Controls.OfType(Of TextBox)().First()

        box.Text = text
        Raise(box, "KeyDown", New KeyEventArgs(Keys.Enter))

    End Sub

End Module
