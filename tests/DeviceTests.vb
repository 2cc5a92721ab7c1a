''' <summary>
''' The jobs of adis16223control, adis16227control and adis16228control on the device stand-in.
''' Jobs that each class does with the same words are theories over the three.
''' </summary>
Public Class DeviceTests
    ''' <summary>
    ''' The register map starts empty and Make fills it, so each test calls Make before any
    ''' Bench.Word lookup.
    ''' </summary>
    Private ReadOnly b As New Bench

    ''' <summary>Wires the part's class with the register map and commands it uses.</summary>
    Private Function Make(part As Integer) As iVIBEcontrol
        ' The 16227 uses REC_CTRL, REC_INFO and FFT_AVG at the addresses where the other parts
        ' have REC_CTRL1, REC_INFO1 and REC_INFO2. ctrl keeps the record control label for the
        ' mode commands.
        Dim ctrl = If(part = 16227, "REC_CTRL", "REC_CTRL1")
        ' All registers lie on page 0, two bytes apart from address 0.
        b.AddRegs(0, "PROD_ID", "COMMAND", ctrl, If(part = 16227, "REC_INFO", "REC_INFO1"), If(part = 16227, "FFT_AVG", "REC_INFO2"),
                  "STATUS", "DIO_CTRL", "MSC_CTRL", "BUF_PNTR", "X_BUF", "Y_BUF", "Z_BUF", "ALM_PNTR", "ALM_X_STAT",
                  "ALM_Y_STAT", "ALM_Z_STAT", "ALM_X_PEAK", "ALM_Y_PEAK", "ALM_Z_PEAK", "ALM_X_FREQ", "ALM_Y_FREQ",
                  "ALM_Z_FREQ", "ALM_F_LOW", "ALM_F_HIGH", "ALM_X_MAG1", "ALM_X_MAG2", "ALM_Y_MAG1", "ALM_Y_MAG2",
                  "ALM_Z_MAG1", "ALM_Z_MAG2", "TIME_STAMP_H", "TIME_STAMP_L", "DAY_MONTH", "YEAR", "REV", "SMPL_PRD",
                  "ENDURANCE_UPR", "ENDURANCE_LWR")
        ' The three buffers are signed, so &HFFFF reads as -1 and &HFFFD as -3 in signed reads.
        For Each axis In {"X_BUF", "Y_BUF", "Z_BUF"}
            b.Reg(axis).IsTwosComp = True
        Next
        ' Start/stop sets bit &H800 of COMMAND. Each mode command writes its value into the low
        ' two bits of the record control register: manual FFT 0, automatic FFT 1, manual time 2,
        ' real time 3.
        b.AddCommand("Record start/stop", "COMMAND", &H800, &H800)
        b.AddCommand("Record Mode Manual FFT", ctrl, 3, 0)
        b.AddCommand("Record Mode Automatic FFT", ctrl, 3, 1)
        b.AddCommand("Record Mode Manual Time", ctrl, 3, 2)
        b.AddCommand("Record Mode Real Time", ctrl, 3, 3)
        ' Any part number other than 16223 and 16227 gets an adis16228control.
        Select Case part
            Case 16223 : Return New adis16223control(b.Reg, b.Dut, b.Commands, b.BFspi, b.Sdp)
            Case 16227 : Return New adis16227control(b.Reg, b.Dut, b.Commands, b.BFspi, b.Sdp)
            Case Else : Return New adis16228control(b.Reg, b.Dut, b.Commands, b.BFspi, b.Sdp)
        End Select
    End Function

    Private Function Words(ParamArray labels() As String) As UShort()
        Return labels.Select(Function(l) b.Word(l)).ToArray()
    End Function

    ''' <summary>
    ''' Only sensor 1 is filled, the one sensor these parts use.
    ''' </summary>
    Private Sub Fill(d As iVIBEcontrol, x As Double(), y As Double(), z As Double())
        d.Sensor(1).dataX = x
        d.Sensor(1).dataY = y
        d.Sensor(1).dataZ = z
    End Sub

    <Theory, InlineData(16223), InlineData(16227), InlineData(16228)>
    Public Sub InitializeOfAnotherPartChangesNothing(part As Integer)
        Dim d = Make(part)
        b.Word("PROD_ID") = 16000
        Dim shown = Bench.Dialogs(Sub() d.initializeDUT(part, b.BFspi))
        ' The mismatch message is the last one shown, and the SPI settings and DIO_CTRL stay 0.
        Assert.Contains("The selected device number, " & part & ", does not match", shown.Last())
        Assert.Equal({0, 0}, {b.BFspi.SclkFrequency, b.BFspi.StallCycles})
        Assert.Equal(0US, b.Word("DIO_CTRL"))
    End Sub

    <Theory, InlineData(16223), InlineData(16227), InlineData(16228)>
    Public Sub AlarmsAreReadAndWrittenThroughThePointer(part As Integer)
        Dim d = Make(part)
        ' The Z status comes third, after X and Y.
        b.Word("ALM_X_STAT") = 1 : b.Word("ALM_Y_STAT") = 2 : b.Word("ALM_Z_STAT") = 3
        Assert.Equal({1UI, 2UI, 3UI}, d.AlarmStatusRead())
        ' Every entry reads the same words, since Bench keys them by address only. Slots 1 to 6
        ' are filled even though these parts have a single sensor.
        b.Word("ALM_F_HIGH") = 10 : b.Word("ALM_Z_MAG1") = 11 : b.Word("ALM_Z_MAG2") = 12
        Dim table = d.AlarmsReadAll()
        Assert.Equal(4, table.Length)
        Assert.Equal({0UI, 10UI, 10UI, 10UI, 10UI, 10UI, 10UI}, table(1).frequencyHigh)
        Assert.Equal({0UI, 11UI, 11UI, 11UI, 11UI, 11UI, 11UI}, table(3).Z1)
        ' Reading all ends with ALM_PNTR at &H306 and &H4000 in COMMAND, while a single read for
        ' alarm 2 leaves &H206.
        Assert.Equal({&H306US, &H4000US}, Words("ALM_PNTR", "COMMAND"))
        Assert.Equal(12UI, d.AlarmsReadSRO(2).Z2(4))
        Assert.Equal(&H206US, b.Word("ALM_PNTR"))

        ' table(3), slot 6 is written last, so the shared ALM_Y_MAG1 word ends as 99, while
        ' ALM_Z_MAG2 keeps 12. COMMAND then holds &H1000.
        table(3).Y1(6) = 99
        d.AlarmsWrite(table)
        Assert.Equal({&H306US, 99US, 12US, &H1000US}, Words("ALM_PNTR", "ALM_Y_MAG1", "ALM_Z_MAG2", "COMMAND"))
    End Sub

    <Theory, InlineData(16223), InlineData(16227), InlineData(16228)>
    Public Sub DeviceFactsDecodeTheirWords(part As Integer)
        Dim d = Make(part)
        ' REV &H112 gives 1.12, and endurance upper 1 with lower 5 gives 65536 + 5 = 65541.
        ' SMPL_PRD &H2FF gives a rate of 204.8.
        b.Word("DAY_MONTH") = &H1215 : b.Word("YEAR") = &H2026 : b.Word("REV") = &H112 : b.Word("PROD_ID") = part
        b.Word("ENDURANCE_UPR") = 1 : b.Word("ENDURANCE_LWR") = 5 : b.Word("SMPL_PRD") = &H2FF
        Assert.Equal(12152026, d.GetCalDate())
        Assert.Equal(1.12, d.GetRevision())
        Assert.Equal(part, d.ProductNumberGet())
        Assert.Equal(65541UI, d.ReadEndurance())
        Assert.Equal(204.8, d.SampleRateGet(), 9)
        ' A given rate is returned unchanged.
        Assert.Equal(1000.0, d.SampleRateGet(1000))
        ' &HB is one non-decimal digit, so bcd2dec returns -1.
        Assert.Equal({1234, -1}, {d.bcd2dec(&H1234), d.bcd2dec(&HB)})
        Assert.Equal(&H9876US, d.dec2bcd(9876))

        ' F in DAY_MONTH and C in REV make both decodes fail with -1.
        b.Word("DAY_MONTH") = &H1F15 : b.Word("REV") = &HC
        Assert.Equal(-1, d.GetCalDate())
        Assert.Equal(-1.0, d.GetRevision())
        Assert.Throws(Of ArgumentException)(Sub() d.dec2bcd(10000))
    End Sub

    <Theory, InlineData(16223), InlineData(16227), InlineData(16228)>
    Public Sub DeviceCommandsWriteTheirWords(part As Integer)
        Dim d = Make(part)
        ' UpdateFlash writes 8 to COMMAND and takes at least 1200 ms; ResetDut then writes &H80.
        Dim took = Bench.Elapsed(Sub() d.UpdateFlash())
        Assert.Equal(8US, b.Word("COMMAND"))
        Assert.True(took >= 1200)
        d.ResetDut()
        Assert.Equal(&H80US, b.Word("COMMAND"))
        ' Start/stop sets &H800 and keeps the &H80 left by the reset, giving &H880.
        d.writeCommand("Record start/stop")
        Assert.Equal(&H880US, b.Word("COMMAND"))
        b.Word("MSC_CTRL") = &H10F
        d.SetupDataReady(1, False, False)
        Assert.Equal(&H108US, b.Word("MSC_CTRL"))
        d.SetupDataReady(2, True, True)
        Assert.Equal(&H10FUS, b.Word("MSC_CTRL"))
        ' Two samples of X 4 and Z -3 come back interleaved, read register by register.
        b.Word("X_BUF") = 4 : b.Word("Z_BUF") = &HFFFD
        Assert.Equal({4.0, -3.0, 4.0, -3.0}, d.readSelectedAxis({b.Reg("X_BUF"), b.Reg("Z_BUF")}, 2))

        Dim before = b.Link.Transfers
        Assert.Throws(Of ArgumentException)(Sub() d.SetupDataReady(3, True, True))
        Assert.Throws(Of ArgumentException)(Sub() d.SetupDataReady(0, True, True))
        Dim shown = Bench.Dialogs(Sub() d.writeCommand("Record Mode Burst"))
        Assert.EndsWith("writeCommand (Record Mode Burst) was not executed.", Assert.Single(shown))
        Assert.Equal(before, b.Link.Transfers)
    End Sub

    <Theory, InlineData(16223), InlineData(16227), InlineData(16228)>
    Public Sub OnlySensorOneExists(part As Integer)
        ' With a single sensor, these seven network calls show five messages in all, starting with
        ' the refusal to select sensor 2, and none reaches the device.
        Dim d = Make(part)
        Dim before = b.Link.Transfers
        Dim shown = Bench.Dialogs(Sub()
                                      d.sensorSelected = 2
                                      d.SensorAdd(2)
                                      d.SensorRemovePreserveID(1)
                                      d.SensorEraseNetID(1)
                                      d.SensorDetectAll()
                                      d.PeriodicModeSet(5)
                                      d.Trigger()
                                  End Sub)
        Assert.Equal(5, shown.Count)
        Assert.EndsWith("cannot select sensor ( 2 )", shown(0))
        Assert.EndsWith("cannot detect all sensors", shown(4))
        ' Sensor 1 stays selected and active, a network capture returns False, and the update
        ' interval reads 1.0 without any transfer.
        Assert.Equal(1, d.sensorSelected)
        Assert.True(d.SensorsOnNetwork.IsActive(1))
        Assert.False(d.waitForNetCapture())
        Assert.Equal(1.0, d.UpdateIntervalRead())
        Assert.Equal(before, b.Link.Transfers)
    End Sub

    ' ---- adis16223control ----

    <Fact>
    Public Sub Adis16223InitializeShowsItsNoteThenSetsSpi()
        ' The 16223 shows its note, then sets 1 MHz SCLK and 50 stall cycles.
        Dim d = Make(16223)
        b.Word("PROD_ID") = 16223
        Dim shown = Bench.Dialogs(Sub() d.initializeDUT(16223, b.BFspi))
        Assert.StartsWith("223 returns time domain data only.", Assert.Single(shown))
        Assert.Equal({1000000, 50}, {b.BFspi.SclkFrequency, b.BFspi.StallCycles})
    End Sub

    <Fact>
    Public Sub Adis16223RecordModeShowsItsNoteAndSendsItsCommand()
        ' Each mode change shows a note. Automatic FFT turns &HF2 into &HF1 with a width of 511,
        ' and real time gives &HF3 with width 1.
        Dim d = Make(16223)
        b.Word("REC_CTRL1") = &HF2
        Dim shown = Bench.Dialogs(Sub() d.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT)
        Assert.Equal({"Refer to data sheet to define 223 capture modes"}, shown)
        Assert.Equal({&HF1, 511}, {CInt(b.Word("REC_CTRL1")), d.BufferWidth})
        Bench.Dialogs(Sub() d.RecordMode = iVIBEcontrol.CapMode.realTimeDomain)
        Assert.Equal({&HF3, 1}, {CInt(b.Word("REC_CTRL1")), d.BufferWidth})
        ' Reading &H12 shows one message, takes manual time domain from the low bits, leaves the
        ' word as it is and sets width 256.
        b.Word("REC_CTRL1") = &H12
        shown = Bench.Dialogs(Sub() d.RecordControl_Read())
        Assert.Single(shown)
        Assert.Equal(iVIBEcontrol.CapMode.manualTimeDomain, d.RecordMode)
        Assert.Equal({&H12, 256}, {CInt(b.Word("REC_CTRL1")), d.BufferWidth})

        ' REC_INFO1 &H8400 and REC_INFO2 3 decode to option 2, range 5, three averages and Fmax
        ' 1280.
        b.Word("REC_INFO1") = &H8400 : b.Word("REC_INFO2") = 3
        d.RecInfo_Read()
        Assert.Equal({2.0, 5.0, 3.0, 1280.0}, {d.recInfo.sampleRateOpt, d.recInfo.RangeG, d.recInfo.AvgCnt, d.recInfo.Fmax})
    End Sub

    <Fact>
    Public Sub Adis16223CaptureScalesTheBuffersByRangeAndMode()
        Dim d = Make(16223)
        ' The 16223 reads FFT words unsigned and multiplies them by 128 at REC_INFO1 &H400: 1
        ' gives 128, 2 gives 256 and &HFFFF gives 65535 × 128, over 511 points. Z_BUF is signed
        ' again afterwards.
        Bench.Dialogs(Sub() d.RecordMode = iVIBEcontrol.CapMode.manualFFT)
        d.AquireBufData()
        Assert.Equal(&H800US, b.Word("COMMAND"))
        b.Word("X_BUF") = 1 : b.Word("Y_BUF") = 2 : b.Word("Z_BUF") = &HFFFF : b.Word("REC_INFO1") = &H400
        Assert.True(d.waitForCapture())
        Assert.False(b.BFspi.DrActive)
        Assert.Equal(Enumerable.Repeat(128.0, 511), d.Sensor(1).dataX)
        Assert.Equal(Enumerable.Repeat(256.0, 511), d.Sensor(1).dataY)
        Assert.Equal(Enumerable.Repeat(65535.0 * 128, 511), d.Sensor(1).dataZ)
        Assert.True(b.Reg("Z_BUF").IsTwosComp)

        ' In manual time at &HC00, Z is read signed and multiplied by 1024, so -1 becomes -1024
        ' over 256 points.
        Bench.Dialogs(Sub() d.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain)
        b.Word("REC_INFO1") = &HC00
        d.ReadBuffers()
        Assert.Equal(Enumerable.Repeat(-1024.0, 256), d.Sensor(1).dataZ)
    End Sub

    <Fact>
    Public Sub Adis16223RealTimeReadsTheSelectedAxisIntoDataX()
        Dim d = Make(16223)
        ' RealTimeSamplingInitialize sets the mode bits to 3 and reads 116 samples of the selected
        ' axis, Z here, into dataX rather than dataZ.
        b.Word("REC_CTRL1") = &H10 : b.Word("Z_BUF") = 7
        d.axisSelected = iVIBEcontrol.axis.z
        d.RealTimeSamplingInitialize()
        Assert.Equal(&H13US, b.Word("REC_CTRL1"))
        Assert.Equal(Enumerable.Repeat(7.0, 116), d.Sensor(1).dataX)
        Assert.True(d.waitForRealTimeData())
        ' RealTimeStop writes &H800 to COMMAND.
        Assert.True(d.waitForGPIO())
        d.RealTimeStop()
        Assert.Equal(&H800US, b.Word("COMMAND"))
    End Sub

    <Fact>
    Public Sub Adis16223StopsWithStartStopAndEscape()
        Dim d = Make(16223)
        ' Holding the ready line keeps waitForGPIO waiting. CancelOp from this thread ends the
        ' wait within two seconds with False and writes &H800 to COMMAND.
        b.Sdp.ReadyHeld = True
        Dim wait = Task.Run(Function() d.waitForGPIO())
        Threading.Thread.Sleep(200)
        d.CancelOp()
        Dim ended = wait.Wait(2000)
        d.userCancel = True
        Assert.True(ended)
        Assert.False(wait.Result)
        Assert.Equal(&H800US, b.Word("COMMAND"))
        ' writeEscape writes &HE8 to address &HE8, which lies outside the register map.
        d.writeEscape()
        Assert.Equal(&HE8US, b.Link.Word(&HE8))
    End Sub

    <Fact>
    Public Sub Adis16223DataLogListsRegistersThenSamples()
        ' The 16223 log has no sensor line, status or alarm entries: only the two REC_INFO words
        ' and the time stamp, then samples with a Z column.
        Dim d = Make(16223)
        b.Word("REC_INFO1") = 7 : b.Word("REC_INFO2") = 8 : b.Word("TIME_STAMP_L") = 11
        Fill(d, {1, 2}, {3, 4}, {5, 6})
        Assert.Equal({"REC_INFO1,7", "REC_INFO2,8", "TIME_STAMP_H,0", "TIME_STAMP_L,11", "Sample #,X axis,Y axis,Z axis", "1,1,3,5", "2,2,4,6"},
                     d.GetDataLogText(","))
    End Sub

    ' ---- adis16227control ----

    <Fact>
    Public Sub Adis16227InitializeSetsSpiDioAndReadsTheRecordMode()
        ' Initialization sets 1 MHz and 50 stalls and writes &HD to DIO_CTRL. It takes automatic
        ' FFT from the low bits of REC_CTRL (&H21) without changing that word.
        Dim d = Make(16227)
        b.Word("PROD_ID") = 16227 : b.Word("REC_CTRL") = &H21
        d.initializeDUT(16227, b.BFspi)
        Assert.Equal({1000000, 50}, {b.BFspi.SclkFrequency, b.BFspi.StallCycles})
        Assert.Equal({&HDUS, &H21US}, Words("DIO_CTRL", "REC_CTRL"))
        Assert.Equal(iVIBEcontrol.CapMode.AutomaticFFT, d.RecordMode)
    End Sub

    <Fact>
    Public Sub Adis16227RecordModeSendsItsCommandButRefusesRealTime()
        Dim d = Make(16227)
        b.Word("REC_CTRL") = &HF1
        ' Manual time turns &HF1 into &HF2 with 512 points. Real time is refused with a message
        ' and REC_CTRL is untouched, though BufferWidth becomes 1.
        d.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
        Assert.Equal({&HF2, 512}, {CInt(b.Word("REC_CTRL")), d.BufferWidth})
        Dim shown = Bench.Dialogs(Sub() d.RecordMode = iVIBEcontrol.CapMode.realTimeDomain)
        Assert.Equal({"ADIS16227 does not support real time mode."}, shown)
        Assert.Equal({&HF2, 1}, {CInt(b.Word("REC_CTRL")), d.BufferWidth})
        ' Reading back maps low bits 0 to manual FFT with 256 points, and maps 3, the real-time
        ' code, to manual FFT as well.
        b.Word("REC_CTRL") = 0
        d.RecordControl_Read()
        Assert.Equal({iVIBEcontrol.CapMode.manualFFT, 256}, {d.RecordMode, d.BufferWidth})
        b.Word("REC_CTRL") = 3
        d.RecordControl_Read()
        Assert.Equal(iVIBEcontrol.CapMode.manualFFT, d.RecordMode)

        ' REC_INFO &H4800 decodes to option 1, range 20 and Fmax 6262.
        b.Word("REC_INFO") = &H4800
        d.RecInfo_Read()
        Assert.Equal({1.0, 20.0, 6262.0}, {d.recInfo.sampleRateOpt, d.recInfo.RangeG, d.recInfo.Fmax})
    End Sub

    <Fact>
    Public Sub Adis16227CaptureScalesTheBuffersByRangeAndMode()
        Dim d = Make(16227)
        d.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
        d.AquireBufData()
        Assert.Equal(&H800US, b.Word("COMMAND"))
        ' At REC_INFO &H400, FFT words are read unsigned and divided by 28: 28 gives 1, 56 gives 2
        ' and &HFFFF gives 65535 / 28. The first wait also clears AutoModeOne.
        b.Word("X_BUF") = 28 : b.Word("Y_BUF") = 56 : b.Word("Z_BUF") = &HFFFF : b.Word("REC_INFO") = &H400
        d.AutoModeOne = True
        Assert.True(d.waitForCapture())
        Assert.False(d.AutoModeOne)
        Assert.True(d.waitForCapture())
        Assert.Equal(Enumerable.Repeat(1.0, 256), d.Sensor(1).dataX)
        Assert.Equal(Enumerable.Repeat(2.0, 256), d.Sensor(1).dataY)
        Assert.Equal(Enumerable.Repeat(65535.0 / 28, 256), d.Sensor(1).dataZ)
        Assert.True(b.Reg("Z_BUF").IsTwosComp)

        ' Manual time at &HC00 leaves the signed Z word unscaled, -1 over 512 points.
        d.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
        b.Word("REC_INFO") = &HC00
        d.ReadBuffers()
        Assert.Equal(Enumerable.Repeat(-1.0, 512), d.Sensor(1).dataZ)
    End Sub

    <Fact>
    Public Sub Adis16227RealTimeReadsTheSelectedAxisIntoDataX()
        Dim d = Make(16227)
        ' Initialization reads Y into dataX. Each later wait resets BUF_PNTR to 0 and reads the
        ' axis then selected, still into dataX.
        b.Word("REC_CTRL") = &H10 : b.Word("Y_BUF") = 9 : b.Word("X_BUF") = 4
        d.axisSelected = iVIBEcontrol.axis.y
        d.RealTimeSamplingInitialize()
        Assert.Equal(&H13US, b.Word("REC_CTRL"))
        Assert.Equal(Enumerable.Repeat(9.0, 116), d.Sensor(1).dataX)
        d.axisSelected = iVIBEcontrol.axis.x
        b.Word("BUF_PNTR") = 5
        Assert.True(d.waitForRealTimeData())
        Assert.Equal(0US, b.Word("BUF_PNTR"))
        Assert.Equal(Enumerable.Repeat(4.0, 116), d.Sensor(1).dataX)
        d.axisSelected = iVIBEcontrol.axis.z
        b.Word("Z_BUF") = &HFFC0
        Assert.True(d.waitForRealTimeData())
        Assert.Equal(Enumerable.Repeat(-64.0, 116), d.Sensor(1).dataX)
        ' With STATUS 0, waitForDR shows "polling Timed Out" and returns False; once bit &H80 is
        ' set it returns True.
        Dim timedOut As Boolean = True
        Assert.Equal({"polling Timed Out"}, Bench.Dialogs(Sub() timedOut = d.waitForDR()))
        Assert.False(timedOut)
        b.Word("STATUS") = &H80
        Assert.True(d.waitForDR())
    End Sub

    <Theory, InlineData(16227), InlineData(16228)>
    Public Sub CancelEscapesUntilTheBusyBitClears(part As Integer)
        ' With STATUS held at &H80 in automatic FFT, CancelOp keeps escaping and stops after 203
        ' transfers. It leaves &HE8 at &HE8 and &H800 in COMMAND, and still sets userCancel.
        Dim d = Make(part)
        d.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
        b.Word("STATUS") = &H80
        Dim before = b.Link.Transfers
        d.CancelOp()
        Assert.True(d.userCancel)
        Assert.Equal(before + 203, b.Link.Transfers)
        Assert.Equal({&HE8US, &H800US}, {b.Link.Word(&HE8), b.Word("COMMAND")})

        ' In manual FFT with the bit clear, cancelling costs two transfers; in real time it writes
        ' &H800 to COMMAND.
        d.RecordMode = iVIBEcontrol.CapMode.manualFFT
        b.Word("STATUS") = 0 : b.Word("COMMAND") = 0
        before = b.Link.Transfers
        d.CancelOp()
        Assert.Equal(before + 2, b.Link.Transfers)
        Bench.Dialogs(Sub() d.RecordMode = iVIBEcontrol.CapMode.realTimeDomain)
        d.CancelOp()
        Assert.Equal(&H800US, b.Word("COMMAND"))

        ' Clearing the escape word first shows that writeEscape alone writes it.
        b.Link.Word(&HE8) = 0
        d.writeEscape()
        Assert.Equal(&HE8US, b.Link.Word(&HE8))
    End Sub

    <Fact>
    Public Sub Adis16227DataLogListsRecInfoStatusAlarmsThenSamples()
        Dim d = Make(16227)
        ' The 16227 log labels REC_INFO as REC_INFO1, has no FFT_AVG line, and lists STATUS as
        ' DIAG_STAT along with the Z alarms.
        b.Word("REC_INFO") = 7 : b.Word("STATUS") = 9 : b.Word("ALM_Z_FREQ") = 3 : b.Word("TIME_STAMP_H") = 1
        Fill(d, {1}, {2}, {3})
        Assert.Equal({"REC_INFO1,7", "DIAG_STAT,9", "ALM_X_STAT,0", "ALM_Y_STAT,0", "ALM_Z_STAT,0", "ALM_X_PEAK,0", "ALM_Y_PEAK,0",
                      "ALM_Z_PEAK,0", "ALM_X_FREQ,0", "ALM_Y_FREQ,0", "ALM_Z_FREQ,3", "TIME_STAMP_H,1", "TIME_STAMP_L,0",
                      "Sample #,X axis,Y axis,Z axis", "1,1,2,3"}, d.GetDataLogText(","))
    End Sub

    ' ---- adis16228control ----

    <Fact>
    Public Sub Adis16228InitializeSetsSpiAndDio()
        ' The 16228 runs SCLK at 2.4 MHz with 50 stalls and writes &HD to DIO_CTRL.
        Dim d = Make(16228)
        b.Word("PROD_ID") = 16228
        d.initializeDUT(16228, b.BFspi)
        Assert.Equal({2400000, 50}, {b.BFspi.SclkFrequency, b.BFspi.StallCycles})
        Assert.Equal(&HDUS, b.Word("DIO_CTRL"))
    End Sub

    <Fact>
    Public Sub Adis16228RecordModeSendsItsCommand()
        Dim d = Make(16228)
        ' Modes set the low bits of &HF0: real time gives &HF3 with width 1, manual time &HF2 with
        ' 512, and manual FFT &HF0 with 256. Reading 1 back gives automatic FFT.
        b.Word("REC_CTRL1") = &HF0
        d.RecordMode = iVIBEcontrol.CapMode.realTimeDomain
        Assert.Equal({&HF3, 1}, {CInt(b.Word("REC_CTRL1")), d.BufferWidth})
        d.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
        Assert.Equal({&HF2, 512}, {CInt(b.Word("REC_CTRL1")), d.BufferWidth})
        d.RecordMode = iVIBEcontrol.CapMode.manualFFT
        Assert.Equal({&HF0, 256}, {CInt(b.Word("REC_CTRL1")), d.BufferWidth})
        b.Word("REC_CTRL1") = 1
        d.RecordControl_Read()
        Assert.Equal({iVIBEcontrol.CapMode.AutomaticFFT, 256}, {d.RecordMode, d.BufferWidth})

        ' REC_INFO1 &H4800 and REC_INFO2 3 give option 1, range 10, three averages and Fmax 1280.
        b.Word("REC_INFO1") = &H4800 : b.Word("REC_INFO2") = 3
        d.RecInfo_Read()
        Assert.Equal({1.0, 10.0, 3.0, 1280.0}, {d.recInfo.sampleRateOpt, d.recInfo.RangeG, d.recInfo.AvgCnt, d.recInfo.Fmax})
    End Sub

    <Fact>
    Public Sub Adis16228CaptureScalesTheBuffersByRangeAndMode()
        Dim d = Make(16228)
        d.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
        d.AquireBufData()
        Assert.Equal(&H800US, b.Word("COMMAND"))
        ' At REC_INFO1 &H800, FFT words are read unsigned and divided by 4: 8 gives 2, 4 gives 1
        ' and &HFFFF gives 65535 / 4. The wait succeeds both before and after AutoModeOne is set.
        b.Word("X_BUF") = 8 : b.Word("Y_BUF") = 4 : b.Word("Z_BUF") = &HFFFF : b.Word("REC_INFO1") = &H800
        Assert.True(d.waitForCapture())
        d.AutoModeOne = True
        Assert.True(d.waitForCapture())
        Assert.Equal(Enumerable.Repeat(2.0, 256), d.Sensor(1).dataX)
        Assert.Equal(Enumerable.Repeat(1.0, 256), d.Sensor(1).dataY)
        Assert.Equal(Enumerable.Repeat(65535.0 / 4, 256), d.Sensor(1).dataZ)

        ' Manual time at REC_INFO1 0 divides the signed word by 20, so -1 becomes -0.05.
        d.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
        b.Word("REC_INFO1") = 0
        d.ReadBuffers()
        Assert.Equal(Enumerable.Repeat(-1.0 / 20, 512), d.Sensor(1).dataZ)
    End Sub

    <Fact>
    Public Sub Adis16228RealTimeSamplesTheSelectedAxis()
        Dim d = Make(16228)
        ' Unlike the other two parts, the waits read the selected axis into that axis's own array,
        ' 256 points each. Z goes into dataZ, and X goes into dataX through the ready pin, which
        ' leaves BFspi's data-ready off and its ready pin on bit 1.
        b.Word("Z_BUF") = &HFFFE : b.Word("X_BUF") = &HFFFD : b.Word("Y_BUF") = 6
        d.axisSelected = iVIBEcontrol.axis.z
        Assert.True(d.waitForRealTimeData())
        Assert.Equal(Enumerable.Repeat(-2.0, 256), d.Sensor(1).dataZ)
        d.axisSelected = iVIBEcontrol.axis.x
        Assert.True(d.waitForRealTimeDataREADYPIN())
        Assert.Equal(Enumerable.Repeat(-3.0, 256), d.Sensor(1).dataX)
        Assert.False(b.BFspi.DrActive)
        Assert.Equal(1UI, b.BFspi.ReadyPin.Bit)
        ' RealTimeSamplingInitialize reads 116 samples into the selected axis's array and sets
        ' REC_CTRL1's low bits to 3.
        d.RealTimeSamplingInitialize()
        Assert.Equal(Enumerable.Repeat(-3.0, 116), d.Sensor(1).dataX)
        d.axisSelected = iVIBEcontrol.axis.y
        d.RealTimeSamplingInitialize()
        Assert.Equal(3US, b.Word("REC_CTRL1"))
        Assert.Equal(Enumerable.Repeat(6.0, 116), d.Sensor(1).dataY)
    End Sub

    <Fact>
    Public Sub Adis16228DataLogListsRegistersThenSamplesOrTheRealTimeAxis()
        Dim d = Make(16228)
        ' The 16228 log lists both REC_INFO words, STATUS as DIAG_STAT, and the X, Y and Z alarms,
        ' then the samples.
        b.Word("REC_INFO1") = 7 : b.Word("REC_INFO2") = 8 : b.Word("ALM_X_PEAK") = 3
        Fill(d, {1}, {2}, {3})
        Assert.Equal({"REC_INFO1,7", "REC_INFO2,8", "DIAG_STAT,0", "ALM_X_STAT,0", "ALM_Y_STAT,0", "ALM_Z_STAT,0", "ALM_X_PEAK,3",
                      "ALM_Y_PEAK,0", "ALM_Z_PEAK,0", "ALM_X_FREQ,0", "ALM_Y_FREQ,0", "ALM_Z_FREQ,0", "TIME_STAMP_H,0",
                      "TIME_STAMP_L,0", "Sample #,X axis,Y axis,Z axis", "1,1,2,3"}, d.GetDataLogText(","))
        ' In real time only the selected axis is logged, with rows numbered from 1.
        d.RecordMode = iVIBEcontrol.CapMode.realTimeDomain
        d.axisSelected = iVIBEcontrol.axis.z
        Fill(d, {5}, {6}, {7})
        Assert.Equal({"1;7"}, d.GetDataLogText(";"))
        d.axisSelected = iVIBEcontrol.axis.y
        Assert.Equal({"1;6"}, d.GetDataLogText(";"))
    End Sub
End Class
