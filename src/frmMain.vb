''' <summary>
''' Connects to the piezo focus device "PIEZO_0" on load and exits the application if it cannot,
''' then a timer keeps a scroll bar and a numeric box showing the device position. User edits in
''' either control go through the Position property, which clamps the target and sends an absolute
''' move. The analog checkbox switches between two remote closed-loop modes and locks the manual
''' controls in analog mode. The timer starts only after the maximum position is read and stops
''' before the device is closed.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each later step runs only while FT_Status stays FT_OK. A failed reset or purge closes
        ' the device, while a failed open only leaves m_connected False.
        m_oPiezo.Open_USB_Device_By_Description("PIEZO_0")
        If m_oPiezo.FT_Status = FT_STATUS.FT_OK Then
            m_oPiezo.Reset_USB_Device()

            If m_oPiezo.FT_Status = FT_STATUS.FT_OK Then
                m_oPiezo.Purge_USB_Device_In()
            End If

            If m_oPiezo.FT_Status = FT_STATUS.FT_OK Then
                m_oPiezo.Purge_USB_Device_Out()
            End If

            If m_oPiezo.FT_Status = FT_STATUS.FT_OK Then
                m_connected = True
            Else
                m_oPiezo.Close_Device()
            End If
        End If
        If Not m_connected Then
            MsgBox("Could not find a Garvodor piezo focus device attached to the system." + vbCrLf + "Please check that the device is connected, and the driver is installed," + vbCrLf + "before trying again.", MsgBoxStyle.Critical, "Garvodor Piezo Not Found")
            ' Application.Exit does not end this handler, so Exit Sub stops the rest of the setup
            ' from running.
            Application.Exit()
            Exit Sub
        End If

        m_oPiezo.SetPiezoStepTriggerOff()
        ' Setting the property rather than the field also enables the manual controls and sends
        ' the remote closed-loop command.
        Me.AnalogControl = False

        ' The three fields are filled by reference. Only the maximum is used, as the top of both
        ' controls and the clamp in Position.
        m_oPiezo.GetMicrocapSensorMapping(m_fMinVoltage, m_fMaxVoltage, m_fMaxPosition)
        txtPosition.Maximum = m_fMaxPosition
        vsbPosition.Maximum = m_fMaxPosition
        lblMaxPosition.Text = m_fMaxPosition.ToString + " µm"
        tmrGetPosition.Enabled = True
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        tmrGetPosition.Enabled = False
        If m_connected Then m_oPiezo.Close_Device()
    End Sub

    Private Sub chkAnalogMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAnalogMode.CheckedChanged
        Me.AnalogControl = chkAnalogMode.Checked
    End Sub

    Private Property AnalogControl() As Boolean
        Get
            Return m_analogControl
        End Get
        Set(ByVal analog As Boolean)
            m_analogControl = analog
            vsbPosition.Enabled = Not m_analogControl
            txtPosition.Enabled = Not m_analogControl
            txtStepSize.Enabled = Not m_analogControl
            If m_analogControl Then
                m_oPiezo.SetRemoteAnalogClosedLoopMode()
            Else
                m_oPiezo.SetRemoteClosedLoopMode()
            End If
        End Set
    End Property

    Private Sub tmrGetPosition_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrGetPosition.Tick
        Dim fPos As Double
        fPos = m_oPiezo.ReadPiezoPosition()

        ' Detaching these handlers stops the writes below from sending the just-read position back
        ' to the device as a new move.
        RemoveHandler vsbPosition.Scroll, AddressOf Me.vsbPosition_Scroll
        RemoveHandler txtPosition.AfterValidate, AddressOf Me.txtPosition_AfterValidate

        vsbPosition.Value = fPos
        txtPosition.Value = fPos

        AddHandler vsbPosition.Scroll, AddressOf Me.vsbPosition_Scroll
        AddHandler txtPosition.AfterValidate, AddressOf Me.txtPosition_AfterValidate
    End Sub

    Private Sub vsbPosition_Scroll() Handles vsbPosition.Scroll
        Me.Position = vsbPosition.Value
    End Sub

    Private Sub txtPosition_AfterValidate(ByRef Value As String, ByRef Valid As Boolean) Handles txtPosition.AfterValidate
        Me.Position = txtPosition.Value
    End Sub

    Public WriteOnly Property Position() As Double
        Set(ByVal value As Double)
            ' With a maximum of 100, a request of 120 becomes 100 and -5 becomes 0.
            If value < 0 Then
                value = 0
            ElseIf value > m_fMaxPosition Then
                value = m_fMaxPosition
            End If
            m_oPiezo.MovePiezoAbsolute(SyncPosition.Open, value)
        End Set
    End Property

    Private Sub txtStepSize_AfterValidate(ByRef Value As String, ByRef Valid As Boolean) Handles txtStepSize.AfterValidate
        Dim st As Double
        st = txtStepSize.Value
        vsbPosition.SmallChange = st
        ' With a maximum of 100 and step 2, this is Min(5, 10) = 5.
        vsbPosition.LargeChange = Math.Min(m_fMaxPosition / 20, st * 5)
        txtPosition.StepSize = st
    End Sub

    Private m_oPiezo As New clsPiezo(PiezoType.USB, 0, 0, 0, 0, 0)
    ''' <summary>
    ''' FormClosing closes the device only when this is True.
    ''' </summary>
    Private m_connected As Boolean = False
    Private m_fMinVoltage As Double
    Private m_fMaxVoltage As Double
    Private m_fMaxPosition As Double
    Private m_analogControl As Boolean = False
End Class
