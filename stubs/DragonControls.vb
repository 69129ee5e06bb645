' Stand-in for the DragonControls library: plain Windows Forms controls with the members that
' frmMain uses. Colours, borders, gradients, fill and tool tips are stored, not drawn.

Namespace DragonControls

    Public Enum FillStyleEnum
        fsSolid
    End Enum

    ''' <summary>
    ''' A vertical scroll bar over a Double range: an arrow at each end, the track and a thumb.
    ''' Minimum is at the top unless Flip is set. The user's arrows, track clicks, thumb drag, keys
    ''' and wheel change Value and raise Scroll; Value set in code raises nothing.
    ''' </summary>
    Public Class dragonVSB
        Inherits Control

        Public Event Scroll()

#Region "Member Variables"

        Private m_Value As Double = 0
        Private m_Dragging As Boolean = False

#End Region

#Region "Properties"

        Public Property Minimum As Double = 0
        Public Property Maximum As Double = 100
        Public Property SmallChange As Double = 1
        Public Property LargeChange As Double = 10
        Public Property Flip As Boolean
        Public Property CursorPosition As Double
        Public Property CursorValue As Double
        Public Property HasFocus As Boolean

        Public Property Value As Double
            Get
                Return m_Value
            End Get
            Set(ByVal value As Double)
                m_Value = Math.Max(Me.Minimum, Math.Min(Me.Maximum, value))
                Me.Invalidate()
            End Set
        End Property

#End Region

#Region "Methods"

        Sub New()
            Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        End Sub

        ''' <summary>
        ''' The thumb's top in pixels: the thumb and both arrows are as high as the bar is wide.
        ''' </summary>
        Private Function ThumbTop() As Integer
            Dim span As Double = Me.Maximum - Me.Minimum
            Dim fraction As Double = If(span > 0, (m_Value - Me.Minimum) / span, 0)
            If Me.Flip Then fraction = 1 - fraction
            Return Me.Width + CInt(fraction * Math.Max(0, Me.Height - 3 * Me.Width))
        End Function

        ''' <summary>
        ''' Moves by delta in the direction of the screen (positive is down) as the user asked.
        ''' </summary>
        Private Sub StepBy(ByVal delta As Double)
            Me.ChangeValue(m_Value + If(Me.Flip, -delta, delta))
        End Sub

        Private Sub ChangeValue(ByVal newValue As Double)
            Dim oldValue As Double = m_Value
            Me.Value = newValue
            If m_Value <> oldValue Then RaiseEvent Scroll()
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Me.Focus()
            Dim top As Integer = Me.ThumbTop()
            If e.Y < Me.Width Then
                Me.StepBy(-Me.SmallChange)
            ElseIf e.Y >= Me.Height - Me.Width Then
                Me.StepBy(Me.SmallChange)
            ElseIf e.Y < top Then
                Me.StepBy(-Me.LargeChange)
            ElseIf e.Y >= top + Me.Width Then
                Me.StepBy(Me.LargeChange)
            Else
                m_Dragging = True
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not m_Dragging Then Exit Sub
            Dim fraction As Double = (e.Y - 1.5 * Me.Width) / Math.Max(1, Me.Height - 3 * Me.Width)
            fraction = Math.Max(0, Math.Min(1, fraction))
            If Me.Flip Then fraction = 1 - fraction
            Me.ChangeValue(Me.Minimum + fraction * (Me.Maximum - Me.Minimum))
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            m_Dragging = False
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            Me.StepBy(-Math.Sign(e.Delta) * Me.SmallChange)
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Return keyData = Keys.Up OrElse keyData = Keys.Down OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            Select Case e.KeyCode
                Case Keys.Up
                    Me.StepBy(-Me.SmallChange)
                Case Keys.Down
                    Me.StepBy(Me.SmallChange)
                Case Keys.PageUp
                    Me.StepBy(-Me.LargeChange)
                Case Keys.PageDown
                    Me.StepBy(Me.LargeChange)
            End Select
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim state As ButtonState = If(Me.Enabled, ButtonState.Normal, ButtonState.Inactive)
            e.Graphics.Clear(SystemColors.ScrollBar)
            ControlPaint.DrawScrollButton(e.Graphics, 0, 0, Me.Width, Me.Width, ScrollButton.Up, state)
            ControlPaint.DrawScrollButton(e.Graphics, 0, Me.Height - Me.Width, Me.Width, Me.Width, ScrollButton.Down, state)
            ControlPaint.DrawButton(e.Graphics, 0, Me.ThumbTop(), Me.Width, Me.Width, state)
        End Sub

#End Region

    End Class

    Public Class dragonLabel
        Inherits Label

        Public Enum BorderStyleEnum
            bsNone
            bsRaised3D
        End Enum

        Public Shadows Property BorderStyle As BorderStyleEnum
        Public Property ColorGradientDark As Color
        Public Property ColorGradientLight As Color
        Public Property FillStyle As FillStyleEnum
        Public Property HorizontalGradient As Boolean
        Public Property ShadeWhenClicked As Boolean

    End Class

    Public Class dragonCheck
        Inherits CheckBox

        Public Property ToolTip As String

    End Class

    ''' <summary>
    ''' A box for a number shown with Style, with up and down buttons beside it. Enter, or leaving
    ''' the box after an edit, validates: a number is clamped into Minimum..Maximum, becomes Value
    ''' and raises AfterValidate; anything else brings Value back and raises nothing. The buttons
    ''' step Value by StepSize and raise AfterValidate. Value set in code only shows it, and not
    ''' over an edit that is not validated yet.
    ''' </summary>
    Public Class dragonText
        Inherits UserControl

        Public Enum DataFormat
            ftDecimal
        End Enum

        Public Event AfterValidate(ByRef Value As String, ByRef Valid As Boolean)

#Region "Member Variables"

        Private WithEvents m_Box As New TextBox
        Private WithEvents m_Up As New Button
        Private WithEvents m_Down As New Button
        Private m_Buttons As New Panel
        Private m_Value As Double = 0
        Private m_Editing As Boolean = False

#End Region

#Region "Properties"

        Public Property Format As DataFormat
        Public Property Minimum As Double = 0
        Public Property Maximum As Double = 100
        Public Property StepSize As Double = 1
        Public Property Style As String = "0.00"
        Public Property Prefix As String
        Public Property Suffix As String
        Public Property Units As String
        Public Property PreviousValue As Object
        Public Property ColorBorderDark As Color
        Public Property ColorBorderLight As Color
        Public Property ToolTip As String

        Public Property Value As Object
            Get
                Return m_Value
            End Get
            Set(ByVal value As Object)
                m_Value = CDbl(value)
                If Not m_Editing Then Me.ShowValue()
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return m_Box.Text
            End Get
            Set(ByVal value As String)
                m_Box.Text = value
            End Set
        End Property

        Public Property Multiline As Boolean
            Get
                Return m_Box.Multiline
            End Get
            Set(ByVal value As Boolean)
                m_Box.Multiline = value
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return m_Box.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                m_Box.ReadOnly = value
            End Set
        End Property

        Public Property TextAlign As HorizontalAlignment
            Get
                Return m_Box.TextAlign
            End Get
            Set(ByVal value As HorizontalAlignment)
                m_Box.TextAlign = value
            End Set
        End Property

        Public Property ShowButtons As Boolean
            Get
                Return m_Buttons.Visible
            End Get
            Set(ByVal value As Boolean)
                m_Buttons.Visible = value
            End Set
        End Property

#End Region

#Region "Methods"

        Sub New()
            m_Box.AutoSize = False
            m_Box.Dock = DockStyle.Fill
            m_Up.Name = "Up"
            m_Up.Dock = DockStyle.Top
            m_Down.Name = "Down"
            m_Down.Dock = DockStyle.Fill
            m_Buttons.Width = 12
            m_Buttons.Dock = DockStyle.Right
            m_Buttons.Controls.AddRange(New Control() {m_Down, m_Up})
            Me.Controls.AddRange(New Control() {m_Box, m_Buttons})
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            m_Up.Height = Me.Height \ 2
        End Sub

        Private Sub ShowValue()
            m_Box.Text = m_Value.ToString(Me.Style)
            m_Editing = False
        End Sub

        ''' <summary>
        ''' Clamps and takes a value the user gave, then raises AfterValidate.
        ''' </summary>
        Private Sub Accept(ByVal newValue As Double)
            Me.PreviousValue = m_Value
            m_Value = Math.Max(Me.Minimum, Math.Min(Me.Maximum, newValue))
            Me.ShowValue()
            Dim shown As String = m_Box.Text
            Dim valid As Boolean = True
            RaiseEvent AfterValidate(shown, valid)
        End Sub

        Private Sub ValidateText()
            Dim entered As Double
            If Double.TryParse(m_Box.Text, entered) Then
                Me.Accept(entered)
            Else
                Me.ShowValue()
            End If
        End Sub

        Private Sub m_Box_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_Box.KeyDown
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                Me.ValidateText()
            Else
                m_Editing = True
            End If
        End Sub

        Private Sub m_Box_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles m_Box.Leave
            If m_Editing Then Me.ValidateText()
        End Sub

        Private Sub m_Up_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_Up.Click
            Me.Accept(m_Value + Me.StepSize)
        End Sub

        Private Sub m_Down_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_Down.Click
            Me.Accept(m_Value - Me.StepSize)
        End Sub

#End Region

    End Class

End Namespace
