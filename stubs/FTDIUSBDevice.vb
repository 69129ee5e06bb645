' Stand-in for the FTDI USB driver's device class (FTDIUSBDevice, FT_STATUS) and for the piezo
' controller behind it: no USB device is driven. A description counts as attached when the
' environment variable FTDI_DEVICES names it (descriptions separated by commas). An open device
' takes each write as one NUL-terminated command, writes it to standard error, one a line, and
' answers the queries with a NUL-terminated reply worked out from what its commands have set.

Public Enum FT_STATUS
    FT_OK = 0
    FT_INVALID_HANDLE = 1
    FT_DEVICE_NOT_FOUND = 2
End Enum

Public Class FTDIUSBDevice

#Region "Member Variables"

    ''' <summary>
    ''' One controller a description, shared by every handle that opens it.
    ''' </summary>
    Private Shared m_Controllers As New Dictionary(Of String, PiezoController)
    Private m_Controller As PiezoController = Nothing
    Private m_InQueue As New List(Of Byte)
    Public FT_Status As FT_STATUS = FT_STATUS.FT_INVALID_HANDLE
    Public FT_In_Buffer(255) As Byte
    Public FT_Out_Buffer() As Byte

#End Region

#Region "Methods"

    Public Sub Open_USB_Device_By_Description(ByVal description As String)

        Dim attached As String = Environment.GetEnvironmentVariable("FTDI_DEVICES") & ""

        If Not attached.Split(","c).Select(Function(d) d.Trim()).Contains(description) Then
            Me.FT_Status = FT_STATUS.FT_DEVICE_NOT_FOUND
            Exit Sub
        End If

        If Not m_Controllers.ContainsKey(description) Then m_Controllers(description) = New PiezoController
        m_Controller = m_Controllers(description)
        m_InQueue.Clear()
        Me.FT_Status = FT_STATUS.FT_OK

    End Sub

    ''' <summary>
    ''' Sets FT_Status for a call on this handle: FT_INVALID_HANDLE unless the device is open.
    ''' </summary>
    Private Function IsOpen() As Boolean

        Me.FT_Status = If(m_Controller Is Nothing, FT_STATUS.FT_INVALID_HANDLE, FT_STATUS.FT_OK)
        Return m_Controller IsNot Nothing

    End Function

    Public Sub Reset_USB_Device()

        Me.IsOpen()

    End Sub

    Public Sub Purge_USB_Device_In()

        If Me.IsOpen() Then m_InQueue.Clear()

    End Sub

    Public Sub Purge_USB_Device_Out()

        ' Writes reach the controller at once, so nothing waits to be sent.
        Me.IsOpen()

    End Sub

    Public Sub Close_USB_Device()

        If Me.IsOpen() Then m_Controller = Nothing

    End Sub

    ''' <summary>
    ''' The number of reply bytes waiting to be read.
    ''' </summary>
    Public Function Get_USB_Device_Queue_Status() As Integer

        If Not Me.IsOpen() Then Return 0
        Return m_InQueue.Count

    End Function

    ''' <summary>
    ''' Moves up to count waiting bytes into FT_In_Buffer from index 0 and returns how many.
    ''' </summary>
    Public Function Read_Data_Bytes(ByVal count As Integer) As Integer

        If Not Me.IsOpen() Then Return 0

        count = Math.Min(count, m_InQueue.Count)
        If FT_In_Buffer.Length < count Then ReDim FT_In_Buffer(count - 1)
        m_InQueue.CopyTo(0, FT_In_Buffer, 0, count)
        m_InQueue.RemoveRange(0, count)
        Return count

    End Function

    ''' <summary>
    ''' Sends the first count bytes of FT_Out_Buffer, one command up to its NUL, and queues the
    ''' controller's reply.
    ''' </summary>
    Public Function Write_Data_Bytes(ByVal count As Integer) As Integer

        If Not Me.IsOpen() Then Return 0

        Dim command As String = String.Empty

        For i As Integer = 0 To count - 1
            If FT_Out_Buffer(i) = 0 Then Exit For
            command &= Chr(FT_Out_Buffer(i))
        Next

        Console.Error.WriteLine(command)

        Dim reply As String = m_Controller.Execute(command)

        If reply IsNot Nothing Then
            For Each c As Char In reply
                m_InQueue.Add(CByte(Asc(c)))
            Next
            m_InQueue.Add(0)
        End If

        Return count

    End Function

#End Region

End Class

''' <summary>
''' The controller behind the link: it remembers what its commands set and answers the queries from
''' that state. It reads numbers with Val and writes them in the invariant culture.
''' </summary>
Friend Class PiezoController

#Region "Member Variables"

    Private m_Position As Double = 0
    Private m_Voltage As Double = 0
    Private m_FullScale As Double = 100
    Private m_Lower As Double = 0
    Private m_Upper As Double = 100
    ''' <summary>
    ''' The last "Hg": start, end, scanning time, period, mode and offset.
    ''' </summary>
    Private m_Motion() As Double = {0, 0, 0, 0, 0, 0}
    Private m_Scanning As Boolean = False
    Private m_Waveforms As New Dictionary(Of String, String)
    Private m_Settings As New SortedDictionary(Of String, String)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Carries out one command and returns its reply without the NUL, or Nothing when the command
    ''' is no query.
    ''' </summary>
    Public Function Execute(ByVal command As String) As String

        Dim prefix As String = Left(command, 2)
        Dim args() As String = Mid(command, 3).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim query As Boolean = args.Length = 0

        Select Case prefix
            Case ""
                ' Only the terminator: nothing to do.
            Case "Pt"
                If query Then Return Me.Number(m_Position)
                m_Position = Val(args(0))
            Case "Rb"
                m_Position += Val(args(0))
            Case "Pu"
                If query Then Return Me.Number(m_Voltage)
                m_Voltage = Val(args(0))
            Case "Te"
                If query Then Return Me.Number(m_FullScale) & " " & Me.Number(m_Lower) & " " & Me.Number(m_Upper)
                If args.Length > 2 AndAlso args(2) = "auto" Then
                    ' "Te fullscale range auto" keeps the lower limit.
                    m_FullScale = Val(args(0))
                    m_Upper = m_Lower + Val(args(1))
                ElseIf args.Length > 2 Then
                    ' "Te fullscale lower upper".
                    m_FullScale = Val(args(0))
                    m_Lower = Val(args(1))
                    m_Upper = Val(args(2))
                End If
            Case "V?"
                Return "Piezo controller stand-in 1.0"
            Case "Tf"
                Return "0"
            Case "S<"
                ' "S< index text": the text starts after the index and its space.
                m_Waveforms(args(0)) = Mid(command, 5 + args(0).Length)
            Case "S>"
                Return If(m_Waveforms.ContainsKey(args(0)), m_Waveforms(args(0)), String.Empty)
            Case "Hg"
                m_Motion = Array.ConvertAll(args, Function(a) Val(a))
            Case "Sc"
                m_Scanning = Val(args(0)) >= 0
            Case "Ne"
                ' The waveform's frequency: one over the period of the defined motion.
                Return Me.Number(If(m_Motion(3) > 0, 1 / m_Motion(3), 0))
            Case "Yt"
                ' While a waveform runs: start, end and a tracking error of a thousandth of the scan.
                If Not m_Scanning Then Return "0 0 0"
                Return Me.Number(m_Motion(0)) & " " & Me.Number(m_Motion(1)) & " " & Me.Number(Math.Abs(m_Motion(1) - m_Motion(0)) / 1000)
            Case "Ho"
                ' "Ho start end scanningTime mode acceleration 0": the shortest retrace speeds up
                ' over half the distance and brakes over the other half.
                Return Me.Number(2 * Math.Sqrt(Math.Abs(Val(args(1)) - Val(args(0))) / Val(args(4))))
            Case "Db", "Er", "Eu", "Se", "Kr"
                If query Then Return String.Join("; ", m_Settings.Select(Function(s) s.Key & " " & s.Value))
                m_Settings(prefix) = String.Join(" ", args)
            Case Else
                m_Settings(prefix) = String.Join(" ", args)
        End Select

        Return Nothing

    End Function

    Private Function Number(ByVal value As Double) As String

        Return value.ToString(Globalization.CultureInfo.InvariantCulture)

    End Function

#End Region

End Class
