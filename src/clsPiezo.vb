' Drives a piezo controller over either a serial port or the inherited FTDI USB transfer calls.
' Each public method builds an ASCII command from a two-letter code in Cmd plus space-separated
' arguments, takes the shared mutex, calls SendPiezoCommand and releases the mutex. Query methods
' then return whichever member field the reply parser filled. SendPiezoCommand flushes pending
' input, writes the command and waits. For read commands it also collects input until a zero
' terminator and picks the field to update by the command's prefix. An analog-mode flag, set when
' a waveform or analog closed-loop mode starts and cleared by the other mode changes, makes the
' move methods return without sending, and most methods show exceptions in a message box instead
' of propagating them.
Imports System.Threading
Imports System.IO.Ports


''' <summary>
''' Wraps one controller connection; the USB path relies on the base class for queue status, reads,
''' writes and the FT_In_Buffer and FT_Out_Buffer arrays.
''' </summary>
Public Class clsPiezo
    Inherits FTDIUSBDevice

#Region "Variables"

    ''' <summary>
    ''' Shared, so one mutex serializes command and reply exchanges across every instance in the
    ''' process; without it, two callers could read each other's replies from the same input queue.
    ''' </summary>
    Private Shared m_Mutex As New Mutex

#End Region

#Region "Properties"

    ''' <summary>
    ''' The constants are the command prefixes that SendPiezoCommand also uses, through StartsWith,
    ''' to decide which field a reply updates.
    ''' </summary>
    Public Structure Cmd

        ''' <summary>
        ''' A VB Structure must declare at least one instance member, so this field exists to make
        ''' the type legal; only the constants carry data.
        ''' </summary>
        Private Header As Integer
        Public Const ClosedLoopAbsolutePosition As String = "Pt"
        Public Const ClosedLoopRelativePosition As String = "Rb"
        Public Const DerivativeGain As String = "Gd"
        Public Const DiagnosticInformation As String = "Db"
        Public Const EncoderPolarity As String = "Er"
        Public Const FirmwareVersion As String = "V?"
        Public Const IntegrationGain As String = "In"
        Public Const LCDBrightnessContrast As String = "Dy"
        Public Const LowpassCutoffFrequency As String = "Ca"
        Public Const MicrocapSensorMapping As String = "Te"
        Public Const AutomaticCalibrationRunning As String = "Tf"
        Public Const NotchFrequency As String = "Na"
        Public Const OpenLoopVoltage As String = "Pu"
        Public Const PIDGainFilterSettings As String = "Kr"
        Public Const PiezoAccuracy As String = "Eu"
        Public Const PiezoCommandLimits As String = "Se"
        Public Const PiezoStepTrigger As String = "Pa"
        Public Const ProportionalGain As String = "Pr"
        Public Const UpdateNonVolatileMemory As String = "He"
        Public Const ReturnControlToSwitches As String = "Si"
        Public Const StartPingPonging As String = "Ar"
        Public Const AutomaticOscillationProtection As String = "Tc"
        Public Const DefineAnalogMotion As String = "Hg"
        Public Const DownloadAnalogWaveform As String = "S>"
        Public Const UploadAnalogWaveform As String = "S<"
        Public Const StartStopAnalogWaveform As String = "Sc"
        Public Const AnalogWaveformFrequency As String = "Ne"
        Public Const AnalogWaveformAccuracy As String = "Yt"
        Public Const FrameTriggerOffset As String = "Os"
        Public Const AnalogWaveformRetraceTime As String = "Ho"

    End Structure

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' "N/A" is the sentinel meaning no version reply has been stored yet; GetFirmwareVersion
    ''' queries the device only while the field still holds it.
    ''' </summary>
    Private m_FirmwareVersion As String = "N/A"
    ''' <summary>
    ''' Updated only by the parser for a Tf reply, as true when the reply's numeric value is above
    ''' zero.
    ''' </summary>
    Private m_calibrationRunning As Boolean = False
    ''' <summary>
    ''' While True, MovePiezoAbsolute and MovePiezoRelative return before sending anything.
    ''' </summary>
    Private m_analogMode As Boolean = False
    ''' <summary>
    ''' Zero selects the serial port; the value is otherwise compared with PiezoType.USB to choose
    ''' the USB calls.
    ''' </summary>
    Private m_CommunicationMethod As Integer
    ''' <summary>
    ''' Created only when the communication method is zero, so the serial branches assume that
    ''' method.
    ''' </summary>
    Private m_SerialSession As SerialPort
    ''' <summary>
    ''' Rebuilt on every USB send as the command's character codes followed by one zero byte.
    ''' </summary>
    Public CommandBuffer() As Byte
    Public quadRead(3) As Integer
    ''' <summary>
    ''' Holds the last parsed Pt reply and keeps its old value when a query times out; m_Voltage
    ''' does the same for Pu replies.
    ''' </summary>
    Private m_Position As Double = 0
    Private m_Voltage As Double = 0
    ''' <summary>
    ''' Filled from a Te reply as the raw values divided by 25; m_MaxPosition keeps its initial 150
    ''' until such a reply is parsed.
    ''' </summary>
    Private m_MinPositionVoltage As Double = 0
    Private m_MaxPositionVoltage As Double = 0
    Private m_MaxPosition As Double = 150
    ''' <summary>
    ''' Holds the last S&gt; reply as received, or Nothing if no such reply has completed.
    ''' </summary>
    Private m_sAnalogWaveform As String = Nothing
    ''' <summary>
    ''' Starting nonzero means MaximumWaveformPeriod has a divisor even before any Ne reply is
    ''' parsed.
    ''' </summary>
    Private m_fAnalogFrequency As Double = &H8000
    ''' <summary>
    ''' Set to -1 when the Yt reply is three zeros or when the Yt query times out.
    ''' </summary>
    Private m_fAnalogAccuracy As Double = 0
    ''' <summary>
    ''' Holds the last parsed Ho reply, which AnalogMotionRetraceTime returns.
    ''' </summary>
    Private m_fMinRetraceTime As Double = 0

#End Region

#Region "Methods"

    ''' <summary>
    ''' No value is ever assigned to the result, so the function returns 0; a USB connection and a
    ''' serial connection each close through their own path.
    ''' </summary>
    Public Function Close_Device() As Integer
        If m_CommunicationMethod = PiezoType.USB Then
            Me.Close_USB_Device()
        ElseIf m_CommunicationMethod = 0 Then
            Me.m_SerialSession.Close()
        End If
    End Function

    ''' <summary>
    ''' Sends Db as a read command so the reply is collected, but no parser branch matches Db, so
    ''' nothing from the reply is stored.
    ''' </summary>
    Public Sub GetDiagnosticInformation()

        Try
            Dim cmd As String = Me.Cmd.DiagnosticInformation

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Er is sent as a read, yet no parser branch matches it, so the call only waits for the reply
    ''' or the timeout.
    ''' </summary>
    Public Sub GetEncoderPolarity()

        Try

            Dim cmd As String = Me.Cmd.EncoderPolarity

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Caches the version: after one reply is stored, later calls return the field without touching
    ''' the device.
    ''' </summary>
    Public Function GetFirmwareVersion() As String

        If m_FirmwareVersion <> "N/A" Then

            Return m_FirmwareVersion

        Else

            Try

                Dim cmd As String = Me.Cmd.FirmwareVersion

                m_Mutex.WaitOne()

                Me.SendPiezoCommand(cmd, True)

                m_Mutex.ReleaseMutex()

                ' If the reply timed out, the field is still "N/A" and the next call queries the
                ' device again.
                Return m_FirmwareVersion

            Catch ex As Exception

                MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                Return "N/A"

            End Try

        End If

    End Function

    Public Function AutomaticCalibrationRunning() As Boolean

        'Return true if the piezo is currently calibrating itself.

        Try

            ' The reply updates m_calibrationRunning, which is read below after the mutex is
            ' released.
            Dim cmd As String = Me.Cmd.AutomaticCalibrationRunning

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

            Return m_calibrationRunning

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' The outputs are copied from the fields after the Te query, so a timed-out reply yields the
    ''' previously stored values, or 0, 0 and 150 if none was ever parsed.
    ''' </summary>
    Public Sub GetMicrocapSensorMapping(ByRef minVoltage As Double, ByRef maxVoltage As Double, _
                                        ByRef maxPosition As Double)

        Try

            Dim cmd As String = Me.Cmd.MicrocapSensorMapping

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

            minVoltage = Me.m_MinPositionVoltage
            maxVoltage = Me.m_MaxPositionVoltage
            maxPosition = Me.m_MaxPosition

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub GetPiezoAccuracy()

        Try

            Dim cmd As String = Me.Cmd.PiezoAccuracy

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub GetPiezoCommandLimits()

        Try

            Dim cmd As String = Me.Cmd.PiezoCommandLimits

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' A False mode sends "Si 0"; the analog flag is cleared afterwards whether or not the send
    ''' succeeded.
    ''' </summary>
    Public Sub ReturnControlToSwitches(ByVal mode As Boolean)
        Try

            Dim cmd As String = String.Empty

            If mode = False Then
                cmd = Me.Cmd.ReturnControlToSwitches & " 0"
            ElseIf mode = True Then

            End If

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message + vbCrLf & ex.StackTrace)

        End Try

        m_analogMode = False

    End Sub

    ''' <summary>
    ''' Arguments are joined with single spaces; for example, 10, 20, 1 and 0.5 give "Ar 10 20 1
    ''' 0.5".
    ''' </summary>
    Public Sub StartPingPonging(ByVal pos1 As Double, ByVal pos2 As Double, _
                                ByVal triggerEnable As Integer, _
                                ByVal settlingAccuracy As Double)

        Try

            Dim cmd As String = String.Empty

            cmd = Me.Cmd.StartPingPonging & " "
            cmd &= pos1.ToString & " "
            cmd &= pos2.ToString & " "
            cmd &= triggerEnable.ToString & " "
            cmd &= settlingAccuracy.ToString

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Only the first argument after Tc depends on state; the two trailing numbers are always sent
    ''' as 200 and 5.
    ''' </summary>
    Public Sub SetAutomaticOscillationProtection(ByVal state As Boolean)

        Try

            Dim cmd As String = String.Empty

            If state = True Then
                cmd = Me.Cmd.AutomaticOscillationProtection & " 1 200 5"
            Else
                cmd = Me.Cmd.AutomaticOscillationProtection & " 0 200 5"
            End If

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' The flag is set before sending, so moves are blocked even if the "Si 7" command fails.
    ''' </summary>
    Public Sub SetRemoteAnalogClosedLoopMode()

        m_analogMode = True

        Try

            Dim cmd As String = String.Empty

            cmd = Me.Cmd.ReturnControlToSwitches & " 7"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message + vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends "Si 5" and then clears the analog flag so moves are accepted again.
    ''' </summary>
    Public Sub SetRemoteClosedLoopMode()

        Try

            Dim cmd As String = String.Empty

            cmd = Me.Cmd.ReturnControlToSwitches & " "

            cmd &= "5"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message + vbCrLf & ex.StackTrace)

        End Try

        m_analogMode = False

    End Sub

    ''' <summary>
    ''' Sends "Si 2" and clears the analog flag afterwards, like the other non-analog mode changes.
    ''' </summary>
    Public Sub SetHandTuningMode()

        Try

            Dim cmd As String = String.Empty

            cmd = Me.Cmd.ReturnControlToSwitches & " 2"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message + vbCrLf & ex.StackTrace)

        End Try

        m_analogMode = False

    End Sub

    ''' <summary>
    ''' Pt followed by a value is a write here: it is sent with isReadCommand False, so no reply is
    ''' parsed and m_Position is not updated.
    ''' </summary>
    Public Sub MovePiezoAbsolute(ByVal modeSelect As Integer, ByVal data As Double)

        If m_analogMode = True Then
            Exit Sub
        End If

        Try

            Dim cmd As String = String.Empty

            Select Case modeSelect
                Case 0
                    ' Any other modeSelect sends an empty command, which is only the terminator.
                    cmd = Me.Cmd.ClosedLoopAbsolutePosition & " " & data
                Case 1
                    ' Mode 1 sets the open-loop voltage with Pu instead of a closed-loop position.
                    cmd = Me.Cmd.OpenLoopVoltage & " " & data
            End Select

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Only mode 0 builds a command, "Rb &lt;data&gt;"; like the absolute move, it is skipped
    ''' entirely while in analog mode.
    ''' </summary>
    Public Sub MovePiezoRelative(ByVal modeSelect As Integer, ByVal data As Double)

        If m_analogMode = True Then
            Exit Sub
        End If

        Try

            Dim cmd As String = String.Empty

            Select Case modeSelect
                Case 0
                    cmd = Me.Cmd.ClosedLoopRelativePosition & " " & data
                Case 1

            End Select

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Only communication method 0 builds and opens a serial port here; any other value leaves
    ''' m_SerialSession unset.
    ''' </summary>
    Sub New(ByVal communicationMethod As Integer, ByVal port As Integer, ByVal baud As Integer, _
            ByVal dataBits As Integer, ByVal stopBits As Integer, ByVal parity As Integer)

        Try

            m_CommunicationMethod = communicationMethod

            If m_CommunicationMethod = 0 Then

                m_SerialSession = New SerialPort

                ' The port number becomes the name, so 3 gives "COM3".
                m_SerialSession.PortName = "COM" & port.ToString
                m_SerialSession.BaudRate = baud
                m_SerialSession.DataBits = dataBits
                ' Any stopBits value other than 1 or 2 selects OnePointFive.
                If stopBits = 1 Then
                    m_SerialSession.StopBits = IO.Ports.StopBits.One
                ElseIf stopBits = 2 Then
                    m_SerialSession.StopBits = IO.Ports.StopBits.Two
                Else
                    m_SerialSession.StopBits = IO.Ports.StopBits.OnePointFive
                End If
                ' Parity codes 0 to 4 map to None, Odd, Even, Mark and Space; any other code falls
                ' back to None.
                If parity = 0 Then
                    m_SerialSession.Parity = IO.Ports.Parity.None
                ElseIf parity = 1 Then
                    m_SerialSession.Parity = IO.Ports.Parity.Odd
                ElseIf parity = 2 Then
                    m_SerialSession.Parity = IO.Ports.Parity.Even
                ElseIf parity = 3 Then
                    m_SerialSession.Parity = IO.Ports.Parity.Mark
                ElseIf parity = 4 Then
                    m_SerialSession.Parity = IO.Ports.Parity.Space
                Else
                    m_SerialSession.Parity = IO.Ports.Parity.None
                End If
                m_SerialSession.Handshake = IO.Ports.Handshake.None
                ' SerialPort timeouts are in milliseconds, so a blocked read or write fails after
                ' 200 ms.
                m_SerialSession.ReadTimeout = 200
                m_SerialSession.WriteTimeout = 200

                ' If opening fails, the message box is shown and the instance remains with a
                ' closed port.
                m_SerialSession.Open()

            End If

        Catch ex As Exception

            MsgBox(ex.Message + vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub ReadPIDGainFilterSettings()

        Try

            Dim cmd As String = Me.Cmd.PIDGainFilterSettings

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the previous position if the reply times out, and 0 if an exception escapes to this
    ''' catch.
    ''' </summary>
    Public Function ReadPiezoPosition() As Double

        Try

            Dim cmd As String = Me.Cmd.ClosedLoopAbsolutePosition

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

            Return m_Position

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as ReadPiezoPosition, but with Pu and m_Voltage.
    ''' </summary>
    Public Function ReadPiezoVoltage() As Double

        Try

            Dim cmd As String = Me.Cmd.OpenLoopVoltage

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

            Return m_Voltage

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Function

    ''' <summary>
    ''' Callers hold m_Mutex around this call, because the flush, write and read steps assume no
    ''' other exchange runs on the same link.
    ''' </summary>
    Public Sub SendPiezoCommand(ByVal command As String, ByVal isReadCommand As Boolean)

        Try

            Dim commandComplete As Boolean = False
            Dim index As Integer
            Dim bytesReceived, bytesRead As Integer
            Dim tStart, timeOut As Double
            Dim tryResponse As Boolean
            Dim outBuffer() As Byte
            Dim bytesReturned As Integer
            Dim xCmd As String
            Dim result As String
            Dim tStop As Double
            Dim strArray() As String
            Dim pos2, k As Integer
            Dim vMinStr, vMaxStr, sTemp As String

            If m_CommunicationMethod = PiezoType.USB Then

                ' ReDim with the string length gives one extra element; for "Pt" the buffer
                ' becomes the codes of P and t followed by a zero byte.
                ReDim CommandBuffer(command.Length)

                For i As Integer = 0 To CommandBuffer.Length - 2

                    CommandBuffer(i) = Asc(command.Substring(i, 1))

                Next

                CommandBuffer(CommandBuffer.Length - 1) = 0

                FT_Out_Buffer = CommandBuffer

                ' Reads and discards whatever is queued, so a late reply to an earlier command is
                ' not parsed as the reply to this one.
                While Me.Get_USB_Device_Queue_Status > 0

                    Me.Read_Data_Bytes(Me.Get_USB_Device_Queue_Status)
                    Thread.Sleep(5)

                End While

                Me.Write_Data_Bytes(CommandBuffer.Length)

            Else

                'Flush the existing queue
                While m_SerialSession.BytesToRead > 0

                    m_SerialSession.ReadExisting()
                    Thread.Sleep(5)

                End While

                ' WriteLine also appends the port's NewLine string after the carriage return.
                m_SerialSession.WriteLine(command & vbCr)

            End If


            ' After Hg, the code sends a separate Pt query and waits for its terminated reply, or
            ' until the elapsed PVStopWatch time exceeds 20, before returning; the reply's content
            ' is not parsed.
            If command.StartsWith(Me.Cmd.DefineAnalogMotion) Then

                timeOut = 20
                tryResponse = False
                tStart = PVStopWatch.Now()

                If m_CommunicationMethod = PiezoType.USB Then

                    ' Built by hand because FT_Out_Buffer needs the same zero-terminated byte form
                    ' that CommandBuffer uses.
                    outBuffer = {Asc("P"), Asc("t"), 0}
                    FT_Out_Buffer = outBuffer
                    Me.Write_Data_Bytes(outBuffer.Length)

                    Do Until tryResponse = True

                        Do While Me.Get_USB_Device_Queue_Status > 0

                            bytesRead = Me.Read_Data_Bytes(Me.Get_USB_Device_Queue_Status)

                            ' The wait ends when the last byte of a read is zero; a terminator in
                            ' the middle of a read does not count.
                            If bytesRead > 0 AndAlso FT_In_Buffer(bytesRead - 1) = 0 Then
                                tryResponse = True

                            End If

                        Loop

                        tStop = PVStopWatch.Now()

                        If tStop - tStart > timeOut Then
                            Exit Do

                        Else

                            Thread.Sleep(5)

                        End If

                    Loop

                Else

                    ' On the serial path, a zero character anywhere in the text read ends the
                    ' wait.
                    xCmd = "Pt" & vbCr
                    m_SerialSession.WriteLine(xCmd)
                    Do Until tryResponse = True

                        Do While m_SerialSession.BytesToRead > 0

                            If m_SerialSession.ReadExisting.Contains(Chr(0)) Then tryResponse = True

                        Loop

                        tStop = PVStopWatch.Now()

                        If (tStop - tStart) > timeOut Then
                            Exit Do

                        Else

                            Thread.Sleep(5)

                        End If

                    Loop

                End If

            Else

                'Wait for commands that may take some time before proceeding.
                Thread.Sleep(20)

            End If


            ' For read commands, input is accumulated into result until it ends in a zero
            ' terminator or the idle window passes.
            If isReadCommand = True Then

                result = String.Empty
                tStart = PVStopWatch.Now

                Do Until commandComplete = True

                    If m_CommunicationMethod = PiezoType.USB Then

                        bytesReturned = Me.Get_USB_Device_Queue_Status()

                        If bytesReturned > 0 Then

                            bytesReceived = Me.Read_Data_Bytes(bytesReturned)

                            For j As Integer = 0 To bytesReceived - 1

                                ' Each received byte becomes one character, so the zero terminator
                                ' appears in result as Chr(0).
                                result &= Chr(FT_In_Buffer(j))

                            Next

                            index = result.IndexOf(Chr(0))

                        Else

                            index = -1

                        End If

                    Else

                        If m_SerialSession.BytesToRead > 0 Then

                            result &= m_SerialSession.ReadExisting
                            index = result.IndexOf(Chr(0))

                        Else

                            index = -1

                        End If

                    End If

                    ' The idle window restarts each time the accumulated text contains a
                    ' terminator, so the 0.25 limit counts from the last time one was seen.
                    If index <> -1 Then
                        tStart = PVStopWatch.Now
                    End If

                    ' The reply is complete only when the final character is a terminator; text
                    ' with an earlier terminator but a partial tail keeps looping.
                    If (index <> -1) AndAlso (result.LastIndexOf(Chr(0)) = (result.Length - 1)) Then

                        commandComplete = True

                        ' Drops every segment before the last terminated one; for example, "12.5",
                        ' zero, "7.0", zero becomes "7.0" followed by zero, so only the newest
                        ' reply is parsed.
                        Do

                            k = result.IndexOf(Chr(0))

                            If k <> (result.Length - 1) AndAlso k <> -1 Then

                                result = result.Substring(k + 1)

                            Else
                                Exit Do

                            End If

                        Loop

                        If command.StartsWith(Me.Cmd.ClosedLoopAbsolutePosition) Then

                            ' Val reads the leading number and stops at the terminator, so "7.0"
                            ' followed by zero gives 7.
                            Me.m_Position = Val(result)

                        ElseIf command.StartsWith(Me.Cmd.OpenLoopVoltage) Then

                            Me.m_Voltage = Val(result)

                        ElseIf command.StartsWith(Me.Cmd.MicrocapSensorMapping) Then

                            ' Takes the second and third space-separated fields; for "X 100 4000"
                            ' the minimum becomes 4, the maximum 160 and the position span 3900.
                            ' With fewer than two spaces, Substring gets -1 and throws, the
                            ' message box is shown and the fields keep their values.
                            pos2 = result.IndexOf(" ")
                            sTemp = result.Substring(pos2 + 1, result.Length - pos2 - 1)
                            pos2 = sTemp.IndexOf(" ")
                            vMinStr = sTemp.Substring(0, pos2)
                            vMaxStr = sTemp.Substring(pos2 + 1, sTemp.Length - pos2 - 1)

                            Me.m_MinPositionVoltage = Val(vMinStr) / 25
                            Me.m_MaxPositionVoltage = Val(vMaxStr) / 25
                            Me.m_MaxPosition = Val(vMaxStr) - Val(vMinStr)

                        ElseIf command.StartsWith(Me.Cmd.FirmwareVersion) Then

                            ' The reply is stored as received, with the trailing terminator.
                            Me.m_FirmwareVersion = result

                        ElseIf command.StartsWith(Me.Cmd.DownloadAnalogWaveform) Then

                            Me.m_sAnalogWaveform = result

                        ElseIf command.StartsWith(Me.Cmd.AnalogWaveformFrequency) Then

                            Me.m_fAnalogFrequency = Val(result)

                        ElseIf command.StartsWith(Me.Cmd.AnalogWaveformAccuracy) Then

                            ' With three or more fields that all read as zero, the accuracy is -1.
                            ' If the first field reads as 4687.5, or there are fewer than three
                            ' fields, the first field is used. Otherwise the third field is used,
                            ' so "1 2 3" gives 3.
                            strArray = result.Split(" ")

                            If strArray.Length >= 3 AndAlso Val(strArray(0)) = 0 AndAlso Val(strArray(1)) = 0 AndAlso Val(strArray(2)) = 0 Then
                                commandComplete = True
                                Me.m_fAnalogAccuracy = -1
                            ElseIf Val(strArray(0)) = 4687.5 OrElse strArray.Length < 3 Then
                                Me.m_fAnalogAccuracy = Val(strArray(0))
                            Else
                                Me.m_fAnalogAccuracy = Val(strArray(2))
                            End If

                        ElseIf command.StartsWith(Me.Cmd.AutomaticCalibrationRunning) Then

                            Me.m_calibrationRunning = Val(result) > 0

                        ElseIf command.StartsWith(Me.Cmd.AnalogWaveformRetraceTime) Then

                            Me.m_fMinRetraceTime = Val(result)

                        End If

                    Else

                        ' The read is abandoned once the time since tStart exceeds 0.25; the
                        ' target field then keeps its old value, except that a Yt query sets the
                        ' accuracy to -1.
                        If (PVStopWatch.Now() - tStart) > 0.25 Then

                            commandComplete = True

                            If (command.StartsWith(Me.Cmd.AnalogWaveformAccuracy)) Then
                                Me.m_fAnalogAccuracy = -1
                            End If

                        End If

                        ' The short sleep keeps the polling loop from spinning while bytes arrive.
                        If commandComplete = False Then Thread.Sleep(5)

                    End If

                Loop

            Else

                'Wait for commands that may take some time before proceeding.
                Thread.Sleep(10)

            End If

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

#End Region

#Region "Set Commands"

    ''' <summary>
    ''' Write commands like this one send "Gd &lt;gain&gt;" and parse no reply; SendPiezoCommand
    ''' only pauses briefly afterwards.
    ''' </summary>
    Public Sub SetDerivativeGain(ByVal gain As Double)

        Try

            Dim cmd As String = Me.Cmd.DerivativeGain & " " & gain

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends "Er &lt;polarity&gt;" without reading; GetEncoderPolarity sends Er with no arguments
    ''' as a read.
    ''' </summary>
    Public Sub SetEncoderPolarity(ByVal polarity As Integer)

        Try

            Dim cmd As String = Me.Cmd.EncoderPolarity & " " & polarity

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub SetIntegrationGain(ByVal gain As Double)

        Try

            Dim cmd As String = Me.Cmd.IntegrationGain & " " & gain

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Both values follow Dy, separated by spaces, for example "Dy 50 80".
    ''' </summary>
    Public Sub SetLCDBrightnessContrast(ByVal brightness As Integer, ByVal contrast As Integer)

        Try

            Dim cmd As String = Me.Cmd.LCDBrightnessContrast & " " & brightness & " " & contrast

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub SetLowpassCutoffFrequency(ByVal frequency As Double)

        Try

            Dim cmd As String = Me.Cmd.LowpassCutoffFrequency & " " & frequency

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' This overload sends three numbers after Te; the two-argument overload below sends "auto" as
    ''' the third field instead.
    ''' </summary>
    Public Sub SetMicrocapSensorMapping(ByVal fullscaleDistance As Double, ByVal lowerLimit As Double, _
                                        ByVal upperLimit As Double)

        Try

            Dim cmd As String = Me.Cmd.MicrocapSensorMapping & " " & fullscaleDistance & " " & lowerLimit & " " & upperLimit

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub SetMicrocapSensorMapping(ByVal fullscaleDistance As Double, ByVal range As Double)

        Try

            Dim cmd As String = Me.Cmd.MicrocapSensorMapping & " " & fullscaleDistance & " " & range & " auto"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends the center frequency and bandwidth after Na, in that order.
    ''' </summary>
    Public Sub SetNotchFrequency(ByVal centerFrequency As Double, ByVal bandwidth As Double)

        Try

            Dim cmd As String = Me.Cmd.NotchFrequency & " " & centerFrequency & " " & bandwidth

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends the lower and then the upper limit after Se.
    ''' </summary>
    Public Sub SetPiezoCommandLimits(ByVal lowerLimit As Double, ByVal upperLimit As Double)

        Try

            Dim cmd As String = Me.Cmd.PiezoCommandLimits & " " & lowerLimit & " " & upperLimit

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub SetProportionalGain(ByVal gain As Double)

        Try

            Dim cmd As String = Me.Cmd.ProportionalGain & " " & gain

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Six fields follow Pa, and the last one is 1 or 0 for bidirectional; for example, 0.5, 1, 0,
    ''' 10 and 20 steps, not bidirectional, give "Pa 0.5 1 0 10 20 0".
    ''' </summary>
    Public Sub SetPiezoStepTrigger(ByVal stepSize As Double, ByVal triggersPerStep As Integer, ByVal triggerPolarity As Integer, ByVal startPosition As Double, _
                                ByVal steps As Integer, Optional ByVal bidirectional As Boolean = False)
        Try

            Dim cmd As String = Me.Cmd.PiezoStepTrigger & " " & stepSize & " " & triggersPerStep & " " & triggerPolarity & " " & startPosition & " " & steps

            If bidirectional Then
                cmd &= " 1"
            Else
                cmd &= " 0"
            End If

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends Pa with three fields, "0.0 0 0", instead of the six that SetPiezoStepTrigger sends.
    ''' </summary>
    Public Sub SetPiezoStepTriggerOff()

        Try

            Dim cmd As String = Me.Cmd.PiezoStepTrigger & " 0.0 0 0"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' He takes no arguments and is sent as a write, so the call returns after the fixed pauses in
    ''' SendPiezoCommand.
    ''' </summary>
    Public Sub UpdateNonVolatileMemory()

        Try

            Dim cmd As String = Me.Cmd.UpdateNonVolatileMemory

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' The fourth number is scanningTime plus retraceTime, and the mode digit is 0 or 1 for
    ''' bidirectional or not, shifted to 2 or 3 when startWithScan is set. For example, 10, 90, 0.01
    ''' and 0.002 with the defaults give "Hg 10.000 90.000 0.010000 0.012000 0 0.000".
    ''' </summary>
    Public Sub DefineAnalogMotion(ByVal startPosition As Double, ByVal endPosition As Double, ByVal scanningTime As Double, _
                                  ByVal retraceTime As Double, Optional ByVal bidirectional As Boolean = True, Optional ByVal offset As Double = 0, _
                                  Optional ByVal startWithScan As Boolean = False)

        Try

            Dim cmd As String = Me.Cmd.DefineAnalogMotion & " " & startPosition.ToString("0.000") & " " & endPosition.ToString("0.000") & " " & Format(scanningTime, "0.000000") _
                                & " " & Format(scanningTime + retraceTime, "0.000000")

            If startWithScan Then
                cmd &= If(bidirectional, " 2 ", " 3 ")
            Else
                cmd &= If(bidirectional, " 0 ", " 1 ")
            End If

            cmd &= Format(offset, "0.000")

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends Ho as a read with the positions, scan time, a 0 or 1 bidirectional digit, the
    ''' acceleration and a trailing 0, then returns the parsed m_fMinRetraceTime. On timeout it
    ''' returns the previous value, and if an exception reaches this catch it returns 0.
    ''' </summary>
    Public Function AnalogMotionRetraceTime(ByVal startPosition As Double, ByVal endPosition As Double, ByVal scanningTime As Double, ByVal acceleration As Double, ByVal bidirectional As Boolean) As Double
        Try

            Dim cmd As String = Me.Cmd.AnalogWaveformRetraceTime & " " & startPosition.ToString & " " & endPosition.ToString _
                                & " " & Format(scanningTime, "0.000000") & If(bidirectional, " 0 ", " 1 ") & acceleration.ToString & " 0"
            Dim time As Double = 0

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            ' Copied before releasing the mutex, so another caller's Ho query cannot overwrite the
            ' field between the reply and this read.
            time = Me.m_fMinRetraceTime

            m_Mutex.ReleaseMutex()

            Return time

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try
    End Function

    ''' <summary>
    ''' Write-only because the setter sends "Os &lt;value&gt;" and there is no query path that would
    ''' fill a field to read back.
    ''' </summary>
    Public WriteOnly Property FrameTriggerOffset() As Double

        Set(ByVal value As Double)

            Try

                Dim cmd As String = Me.Cmd.FrameTriggerOffset & " " & value.ToString

                m_Mutex.WaitOne()

                Me.SendPiezoCommand(cmd, False)

                m_Mutex.ReleaseMutex()

            Catch ex As Exception

                MsgBox(ex.Message & vbCrLf & ex.StackTrace)

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Sends "S&gt; 0" as a read and returns the last stored waveform reply, which is the previous
    ''' one or Nothing if this reply timed out.
    ''' </summary>
    Public Function DownloadAnalogGoalWaveform(ByRef waveform As String) As String

        Try

            Dim cmd As String = Me.Cmd.DownloadAnalogWaveform & " 0"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message + vbCrLf & ex.StackTrace)

        End Try

        Return Me.m_sAnalogWaveform

    End Function

    ''' <summary>
    ''' Same as the goal download but with selector 1; both share m_sAnalogWaveform, so the return
    ''' value is whichever S&gt; reply completed last.
    ''' </summary>
    Public Function DownloadAnalogCorrectedWaveform(ByRef waveform As String) As String

        Try

            Dim cmd As String = Me.Cmd.DownloadAnalogWaveform & " 1"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

        Return Me.m_sAnalogWaveform

    End Function

    ''' <summary>
    ''' The waveform text is appended unchanged after "S&lt; 0 ", and selector 1 in the next method
    ''' marks the corrected waveform.
    ''' </summary>
    Public Sub UploadAnalogGoalWaveform(ByVal waveform As String)

        Try

            Dim cmd As String = Me.Cmd.UploadAnalogWaveform & " 0 " & waveform

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    Public Sub UploadAnalogCorrectedWaveform(ByVal waveform As String)

        Try

            Dim cmd As String = Me.Cmd.UploadAnalogWaveform & " 1 " & waveform

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sets the analog flag before sending. The trigger count, with an optional "-" for falling
    ''' edge, is added only when startWithTrigger is set, so True, 4, True and True give "Sc 1 -4".
    ''' </summary>
    Public Sub StartAnalogWaveform(ByVal startWithTrigger As Boolean, Optional ByVal triggersPerPeriod As Integer = 0, _
                                   Optional ByVal startTriggerIsSyncTrigger As Boolean = False, _
                                   Optional ByVal syncTrigger_TriggerOnFallingEdge As Boolean = False)

        m_analogMode = True

        Try

            Dim cmd As String = Me.Cmd.StartStopAnalogWaveform & If(startTriggerIsSyncTrigger, " 1", " 0")
            Dim triggerToggle As String = If(syncTrigger_TriggerOnFallingEdge, "-", "")

            If startWithTrigger Then
                cmd = cmd & " " & triggerToggle & triggersPerPeriod.ToString
            End If

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Sends "Sc -1" and then clears the analog flag so moves are accepted again.
    ''' </summary>
    Public Sub StopAnalogWaveform()

        Try

            Dim cmd As String = Me.Cmd.StartStopAnalogWaveform & " -1"

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, False)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

        m_analogMode = False

    End Sub

    ''' <summary>
    ''' Sends Ne as a read and returns the parsed frequency, or the previous value if the reply
    ''' timed out.
    ''' </summary>
    Public Function AnalogWaveformFrequency() As Double

        Try

            Dim cmd As String = Me.Cmd.AnalogWaveformFrequency

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

        Return Me.m_fAnalogFrequency

    End Function

    ''' <summary>
    ''' Queries Ne, then divides &amp;HC000 (49152) by the stored frequency; with the initial
    ''' &amp;H8000 (32768) the result is 1.5.
    ''' </summary>
    Public Function MaximumWaveformPeriod() As Double

        Try

            Dim cmd As String = Me.Cmd.AnalogWaveformFrequency

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

        Return &HC000 / Me.m_fAnalogFrequency

    End Function

    ''' <summary>
    ''' Returns the value chosen by the Yt parsing rules, or -1 when the reply was three zeros or
    ''' did not arrive in time.
    ''' </summary>
    Public Function AnalogWaveformAccuracy() As Double

        Try

            Dim cmd As String = Me.Cmd.AnalogWaveformAccuracy

            m_Mutex.WaitOne()

            Me.SendPiezoCommand(cmd, True)

            m_Mutex.ReleaseMutex()

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace)

        End Try

        Return Me.m_fAnalogAccuracy

    End Function

#End Region

End Class
