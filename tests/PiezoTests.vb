''' <summary>
''' clsPiezo's controller calls over USB on the device stand-in.
''' </summary>
<Collection("Device")>
Public Class PiezoTests

    <Fact>
    Public Sub MovesAndReadsPositionAndVoltage()

        Dim piezo As clsPiezo = OpenPiezo()

        ' Mode 0 sets the position with "Pt" and mode 1 sets the voltage with "Pu". Each read
        ' queries its value back from the shared controller.
        piezo.MovePiezoAbsolute(0, 12.5)
        Assert.Equal(12.5, piezo.ReadPiezoPosition())
        piezo.MovePiezoRelative(0, 2.5)
        Assert.Equal(15.0, piezo.ReadPiezoPosition())
        piezo.MovePiezoAbsolute(1, 30)
        Assert.Equal(30.0, piezo.ReadPiezoVoltage())

    End Sub

    <Fact>
    Public Sub AnalogModesBlockMovesUntilRemoteControlReturns()

        Dim piezo As clsPiezo = OpenPiezo()
        Dim move As Action = Sub() piezo.MovePiezoAbsolute(0, 5)

        ' In remote analog mode a move sends nothing, and only "Si 5" brings moves back.
        Assert.Equal({"Si 7"}, Sent(Sub() piezo.SetRemoteAnalogClosedLoopMode()))
        Assert.Empty(Sent(move))
        Assert.Equal({"Si 5"}, Sent(Sub() piezo.SetRemoteClosedLoopMode()))
        Assert.Equal({"Pt 5"}, Sent(move))

        piezo.StartAnalogWaveform(False)
        Assert.Empty(Sent(move))
        Assert.Equal({"Sc -1"}, Sent(Sub() piezo.StopAnalogWaveform()))
        Assert.Equal({"Pt 5"}, Sent(move))
        Assert.Equal({"Si 2"}, Sent(Sub() piezo.SetHandTuningMode()))
        Assert.Equal({"Si 0"}, Sent(Sub() piezo.ReturnControlToSwitches(False)))

    End Sub

    <Fact>
    Public Sub SensorMappingCalibrationAndCachedVersion()

        Dim piezo As clsPiezo = OpenPiezo()
        Dim minVoltage, maxVoltage, maxPosition As Double

        Try
            ' With a lower limit of 25 and an upper of 125, the expected voltages are a
            ' twenty-fifth of each limit, 1 and 5. The maximum position is the span, 100.
            Assert.Equal({"Te 200 25 125"}, Sent(Sub() piezo.SetMicrocapSensorMapping(200, 25, 125)))
            piezo.GetMicrocapSensorMapping(minVoltage, maxVoltage, maxPosition)
            Assert.Equal({1.0, 5.0, 100.0}, {minVoltage, maxVoltage, maxPosition})

            ' The "auto" form keeps the lower limit of 25 and sets the upper to 25 + 80 = 105.
            ' That gives voltages of 1 and 4.2 and a span of 80.
            Assert.Equal({"Te 150 80 auto"}, Sent(Sub() piezo.SetMicrocapSensorMapping(150, 80)))
            piezo.GetMicrocapSensorMapping(minVoltage, maxVoltage, maxPosition)
            Assert.Equal({1.0, 4.2, 80.0}, {minVoltage, maxVoltage, maxPosition})
        Finally
            ' The controller is shared for the whole run, so the 100 0 100 mapping is put back for
            ' the form tests, which expect a range of 100.
            piezo.SetMicrocapSensorMapping(100, 0, 100)
        End Try

        Assert.False(piezo.AutomaticCalibrationRunning())
        Dim versions As New List(Of String)
        ' Two calls send only one "V?", so the version is kept after the first reply. Both results
        ' still end with the reply's NUL.
        Assert.Equal({"V?"}, Sent(Sub() versions.AddRange({piezo.GetFirmwareVersion(), piezo.GetFirmwareVersion()})))
        Assert.All(versions, Sub(v) Assert.Equal("Piezo controller stand-in 1.0" & Chr(0), v))

    End Sub

    <Fact>
    Public Sub SettingsTriggersAndQueriesSendTheirCommands()

        Dim piezo As clsPiezo = OpenPiezo()

        Dim commands() As String = Sent(
            Sub()
                piezo.SetProportionalGain(1.5)
                piezo.SetIntegrationGain(2)
                piezo.SetDerivativeGain(0.25)
                piezo.SetLowpassCutoffFrequency(500)
                piezo.SetNotchFrequency(1200, 50)
                piezo.SetEncoderPolarity(1)
                piezo.SetLCDBrightnessContrast(3, 4)
                piezo.SetPiezoCommandLimits(-10, 110)
                piezo.SetAutomaticOscillationProtection(True)
                piezo.SetAutomaticOscillationProtection(False)
                piezo.UpdateNonVolatileMemory()
                piezo.SetPiezoStepTrigger(0.1, 1, 0, 10, 50, True)
                piezo.SetPiezoStepTriggerOff()
                piezo.StartPingPonging(10, 20, 1, 0.05)
                piezo.GetDiagnosticInformation()
                piezo.GetEncoderPolarity()
                piezo.GetPiezoAccuracy()
                piezo.GetPiezoCommandLimits()
                piezo.ReadPIDGainFilterSettings()
            End Sub)

        ' The queries at the end go out as bare prefixes. "Pa 0.0 0 0" from SetPiezoStepTriggerOff
        ' is also the first command the form sends on load.
        Assert.Equal({"Pr 1.5", "In 2", "Gd 0.25", "Ca 500", "Na 1200 50", "Er 1", "Dy 3 4", "Se -10 110",
                      "Tc 1 200 5", "Tc 0 200 5", "He", "Pa 0.1 1 0 10 50 1", "Pa 0.0 0 0", "Ar 10 20 1 0.05",
                      "Db", "Er", "Eu", "Se", "Kr"}, commands)

    End Sub

    <Fact>
    Public Sub AnalogScanDefinesUploadsRunsAndMeasures()

        Dim piezo As clsPiezo = OpenPiezo()

        piezo.UploadAnalogGoalWaveform("0 5 10")
        piezo.UploadAnalogCorrectedWaveform("0 6 11")
        Assert.Equal("0 5 10" & Chr(0), piezo.DownloadAnalogGoalWaveform(Nothing))
        Assert.Equal("0 6 11" & Chr(0), piezo.DownloadAnalogCorrectedWaveform(Nothing))

        ' The period in "Hg" is the scanning time plus the retrace, 0.01 + 0.002 = 0.012. A "Pt"
        ' query follows the definition.
        Assert.Equal({"Hg 0.000 10.000 0.010000 0.012000 0 0.000", "Pt"}, Sent(Sub() piezo.DefineAnalogMotion(0, 10, 0.01, 0.002)))
        Assert.Equal({"Ho 0 10 0.010000 0 10 0"}, Sent(Sub() Assert.Equal(2.0, piezo.AnalogMotionRetraceTime(0, 10, 0.01, 10, True))))
        Assert.Equal({"Os 0.5"}, Sent(Sub() piezo.FrameTriggerOffset = 0.5))
        ' The frequency comes from the "Ne" reply, one over the 0.012 period defined above. The
        ' maximum period scales with that same period.
        Assert.Equal(1 / 0.012, piezo.AnalogWaveformFrequency(), 6)
        Assert.Equal(&HC000 * 0.012, piezo.MaximumWaveformPeriod(), 6)

        Assert.Equal(-1.0, piezo.AnalogWaveformAccuracy())
        Assert.Equal({"Sc 1 -4"}, Sent(Sub() piezo.StartAnalogWaveform(True, 4, True, True)))
        Assert.Equal(0.01, piezo.AnalogWaveformAccuracy())
        ' Stopping clears the shared controller's scanning state, so later tests do not find a
        ' waveform running.
        piezo.StopAnalogWaveform()

    End Sub

End Class
