<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.vsbPosition = New DragonControls.dragonVSB
        Me.lblPosition = New DragonControls.dragonLabel
        Me.txtPosition = New DragonControls.dragonText
        Me.chkAnalogMode = New DragonControls.dragonCheck
        Me.txtStepSize = New DragonControls.dragonText
        Me.lblStepSize = New DragonControls.dragonLabel
        Me.tmrGetPosition = New System.Windows.Forms.Timer(Me.components)
        Me.lblMinPosition = New DragonControls.dragonLabel
        Me.lblMaxPosition = New DragonControls.dragonLabel
        Me.SuspendLayout()
        '
        'vsbPosition
        '
        Me.vsbPosition.CursorPosition = 0
        Me.vsbPosition.CursorValue = 0
        Me.vsbPosition.Flip = False
        Me.vsbPosition.HasFocus = False
        Me.vsbPosition.LargeChange = 50
        Me.vsbPosition.Location = New System.Drawing.Point(62, 12)
        Me.vsbPosition.Maximum = 100
        Me.vsbPosition.Minimum = 0
        Me.vsbPosition.Name = "vsbPosition"
        Me.vsbPosition.Size = New System.Drawing.Size(15, 159)
        Me.vsbPosition.SmallChange = 10
        Me.vsbPosition.TabIndex = 0
        Me.vsbPosition.Value = 0
        '
        'lblPosition
        '
        Me.lblPosition.BorderStyle = DragonControls.dragonLabel.BorderStyleEnum.bsNone
        Me.lblPosition.ColorGradientDark = System.Drawing.Color.FromArgb(CType(CType(183, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.lblPosition.ColorGradientLight = System.Drawing.Color.White
        Me.lblPosition.HorizontalGradient = False
        Me.lblPosition.Location = New System.Drawing.Point(86, 67)
        Me.lblPosition.Name = "lblPosition"
        Me.lblPosition.ShadeWhenClicked = False
        Me.lblPosition.Size = New System.Drawing.Size(85, 15)
        Me.lblPosition.TabIndex = 1
        Me.lblPosition.Text = "Position in µm"
        Me.lblPosition.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtPosition
        '
        Me.txtPosition.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.txtPosition.ColorBorderDark = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.txtPosition.ColorBorderLight = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(127, Byte), Integer))
        Me.txtPosition.Format = DragonControls.dragonText.DataFormat.ftDecimal
        Me.txtPosition.Location = New System.Drawing.Point(86, 83)
        Me.txtPosition.Maximum = 100
        Me.txtPosition.Minimum = 0
        Me.txtPosition.Multiline = False
        Me.txtPosition.Name = "txtPosition"
        Me.txtPosition.Prefix = ""
        Me.txtPosition.PreviousValue = CType(0, Object)
        Me.txtPosition.ReadOnly = False
        Me.txtPosition.ShowButtons = True
        Me.txtPosition.Size = New System.Drawing.Size(85, 15)
        Me.txtPosition.StepSize = 10
        Me.txtPosition.Style = "0.00"
        Me.txtPosition.Suffix = ""
        Me.txtPosition.TabIndex = 2
        Me.txtPosition.Text = "0.00"
        Me.txtPosition.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPosition.ToolTip = "Current position of piezo"
        Me.txtPosition.Units = ""
        Me.txtPosition.Value = CType(0, Object)
        '
        'chkAnalogMode
        '
        Me.chkAnalogMode.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.chkAnalogMode.Location = New System.Drawing.Point(86, 10)
        Me.chkAnalogMode.Name = "chkAnalogMode"
        Me.chkAnalogMode.Size = New System.Drawing.Size(87, 18)
        Me.chkAnalogMode.TabIndex = 3
        Me.chkAnalogMode.Text = "Analog Mode"
        Me.chkAnalogMode.ToolTip = "Control piezo position with an external 0-10 V drive signal"
        Me.chkAnalogMode.UseVisualStyleBackColor = True
        '
        'txtStepSize
        '
        Me.txtStepSize.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.txtStepSize.ColorBorderDark = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.txtStepSize.ColorBorderLight = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(127, Byte), Integer))
        Me.txtStepSize.Format = DragonControls.dragonText.DataFormat.ftDecimal
        Me.txtStepSize.Location = New System.Drawing.Point(86, 156)
        Me.txtStepSize.Maximum = 1000
        Me.txtStepSize.Minimum = 0
        Me.txtStepSize.Multiline = False
        Me.txtStepSize.Name = "txtStepSize"
        Me.txtStepSize.Prefix = ""
        Me.txtStepSize.PreviousValue = CType(10, Object)
        Me.txtStepSize.ReadOnly = False
        Me.txtStepSize.ShowButtons = True
        Me.txtStepSize.Size = New System.Drawing.Size(85, 15)
        Me.txtStepSize.StepSize = 10
        Me.txtStepSize.Style = "0.00"
        Me.txtStepSize.Suffix = ""
        Me.txtStepSize.TabIndex = 5
        Me.txtStepSize.Text = "10.00"
        Me.txtStepSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtStepSize.ToolTip = "Step size for position controls"
        Me.txtStepSize.Units = ""
        Me.txtStepSize.Value = CType(10, Object)
        '
        'lblStepSize
        '
        Me.lblStepSize.BorderStyle = DragonControls.dragonLabel.BorderStyleEnum.bsNone
        Me.lblStepSize.ColorGradientDark = System.Drawing.Color.FromArgb(CType(CType(183, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.lblStepSize.ColorGradientLight = System.Drawing.Color.White
        Me.lblStepSize.HorizontalGradient = False
        Me.lblStepSize.Location = New System.Drawing.Point(86, 140)
        Me.lblStepSize.Name = "lblStepSize"
        Me.lblStepSize.ShadeWhenClicked = False
        Me.lblStepSize.Size = New System.Drawing.Size(85, 15)
        Me.lblStepSize.TabIndex = 4
        Me.lblStepSize.Text = "Step Size in µm"
        Me.lblStepSize.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tmrGetPosition
        '
        '
        'lblMinPosition
        '
        Me.lblMinPosition.BorderStyle = DragonControls.dragonLabel.BorderStyleEnum.bsRaised3D
        Me.lblMinPosition.ColorGradientDark = System.Drawing.Color.FromArgb(CType(CType(183, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.lblMinPosition.ColorGradientLight = System.Drawing.Color.White
        Me.lblMinPosition.FillStyle = DragonControls.FillStyleEnum.fsSolid
        Me.lblMinPosition.HorizontalGradient = False
        Me.lblMinPosition.Location = New System.Drawing.Point(12, 12)
        Me.lblMinPosition.Name = "lblMinPosition"
        Me.lblMinPosition.ShadeWhenClicked = False
        Me.lblMinPosition.Size = New System.Drawing.Size(50, 15)
        Me.lblMinPosition.TabIndex = 6
        Me.lblMinPosition.Text = "0 µm"
        Me.lblMinPosition.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblMaxPosition
        '
        Me.lblMaxPosition.BorderStyle = DragonControls.dragonLabel.BorderStyleEnum.bsRaised3D
        Me.lblMaxPosition.ColorGradientDark = System.Drawing.Color.FromArgb(CType(CType(183, Byte), Integer), CType(CType(178, Byte), Integer), CType(CType(227, Byte), Integer))
        Me.lblMaxPosition.ColorGradientLight = System.Drawing.Color.White
        Me.lblMaxPosition.FillStyle = DragonControls.FillStyleEnum.fsSolid
        Me.lblMaxPosition.HorizontalGradient = False
        Me.lblMaxPosition.Location = New System.Drawing.Point(12, 157)
        Me.lblMaxPosition.Name = "lblMaxPosition"
        Me.lblMaxPosition.ShadeWhenClicked = False
        Me.lblMaxPosition.Size = New System.Drawing.Size(50, 15)
        Me.lblMaxPosition.TabIndex = 7
        Me.lblMaxPosition.Text = "1000 µm"
        Me.lblMaxPosition.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(183, 182)
        Me.Controls.Add(Me.lblMaxPosition)
        Me.Controls.Add(Me.lblMinPosition)
        Me.Controls.Add(Me.txtStepSize)
        Me.Controls.Add(Me.lblStepSize)
        Me.Controls.Add(Me.chkAnalogMode)
        Me.Controls.Add(Me.txtPosition)
        Me.Controls.Add(Me.lblPosition)
        Me.Controls.Add(Me.vsbPosition)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "ObdeBex"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents vsbPosition As DragonControls.dragonVSB
    Friend WithEvents lblPosition As DragonControls.dragonLabel
    Friend WithEvents txtPosition As DragonControls.dragonText
    Friend WithEvents chkAnalogMode As DragonControls.dragonCheck
    Friend WithEvents txtStepSize As DragonControls.dragonText
    Friend WithEvents lblStepSize As DragonControls.dragonLabel
    Friend WithEvents tmrGetPosition As System.Windows.Forms.Timer
    Friend WithEvents lblMinPosition As DragonControls.dragonLabel
    Friend WithEvents lblMaxPosition As DragonControls.dragonLabel

End Class
