''' <summary>
''' The hub's jobs through adis16000control on the device stand-in.
''' </summary>
Public Class Adis16000Tests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts from its own
    ''' Bench and hub.
    ''' </summary>
    Private ReadOnly b As New Bench
    Private ReadOnly hub As adis16000control

    Public Sub New()
        ' AddRegs places the labels two bytes apart from the first address. The hub's own
        ' registers sit at 0 through &HC, and the sensor registers start at &H40 with SENS_ID.
        b.AddRegs(0, "PROD_ID_16K", "COMMAND_16K", "COMMAND_DATA_BUF", "STATUS_16K", "SCRATCH_D", "GPO_CTRL", "GPO")
        b.AddRegs(&H40, "SENS_ID", "COMMAND_S", "UPDT_FLAG", "UPDT_INTERVAL", "INTERVAL_SCL", "REC_CTRL1", "REC_INFO1",
                  "REC_INFO2", "STATUS", "BUF_PNTR", "X_BUF", "Y_BUF", "ALM_PNTR", "ALM_X_STAT", "ALM_Y_STAT",
                  "ALM_X_PEAK", "ALM_Y_PEAK", "ALM_X_FREQ", "ALM_Y_FREQ", "ALM_F_LOW", "ALM_F_HIGH", "ALM_X_MAG1",
                  "ALM_X_MAG2", "ALM_Y_MAG1", "ALM_Y_MAG2", "TIME_STAMP_H", "TIME_STAMP_L", "DAY_MONTH", "YEAR",
                  "REV", "SMPL_PRD", "ENDURANCE_UPR", "ENDURANCE_LWR")
        ' Every register from &H40 up moves to page 1, the page of node 1. Selecting another node
        ' repages only these registers; the hub registers below &H40 keep page 0. Bench.Word looks
        ' words up by address alone, so every node reads and writes the same word for a given
        ' register.
        For Each r As RegClass In b.Reg
            If r.Address >= &H40 Then r.Page = 1
        Next
        ' The buffer registers are signed, so &HFFF0 reads as -16 and &HFFFE as -2 in the
        ' time-domain and real-time reads below.
        b.Reg("X_BUF").IsTwosComp = True
        b.Reg("Y_BUF").IsTwosComp = True
        ' The command list is still empty here; only DeviceCommandsWriteTheirWords adds an entry.
        hub = New adis16000control(b.Reg, b.Dut, b.Commands, b.BFspi, b.Sdp)
    End Sub

    <Fact>
    Public Sub InitializeMarksThePairedNodesAndSelectsTheFirst()
        ' The ID read back equals the number passed to initializeDUT, so initialization goes on to
        ' set SPI and the node table.
        b.Word("PROD_ID_16K") = 16000
        ' &H15 has bits 0, 2 and 4 set, and the test expects exactly nodes 2 and 4 active. That
        ' fits bit n marking node n, with bit 0 naming no node from 1 to 6.
        b.Word("SCRATCH_D") = &H15
        hub.initializeDUT(16000, b.BFspi)
        ' A matching part sets SCLK to 2 MHz and 80 stall cycles; the mismatch test expects both
        ' to stay 0.
        Assert.Equal({2000000, 80}, {b.BFspi.SclkFrequency, b.BFspi.StallCycles})
        Assert.Equal({False, True, False, True, False, False}, Enumerable.Range(1, 6).Select(Function(n) hub.SensorsOnNetwork.IsActive(n)))
        ' The first active node, 2, becomes the selection, and X_BUF moves to page 2, so a node's
        ' page number equals its node number.
        Assert.Equal(2, hub.sensorSelected)
        Assert.Equal(2UI, b.Reg("X_BUF").Page)
        ' Initialization also writes 8 to GPO_CTRL; a mismatch leaves it 0.
        Assert.Equal(8US, b.Word("GPO_CTRL"))
    End Sub

    <Fact>
    Public Sub InitializeOfAnotherPartLeavesSpiAndNodesUntouched()
        b.Word("PROD_ID_16K") = 16228
        b.Word("SCRATCH_D") = &H2
        ' Node 5 is marked before the call so the test can show that a mismatch neither clears nor
        ' rebuilds the node table.
        hub.SensorsOnNetwork.setActive(5)
        ' Dialogs closes each box as it appears and returns its text; exactly one message is
        ' expected.
        Dim shown = Bench.Dialogs(Sub() hub.initializeDUT(16000, b.BFspi))
        Assert.Contains("The selected device number, 16000, does not match", Assert.Single(shown))
        Assert.Equal({0, 0}, {b.BFspi.SclkFrequency, b.BFspi.StallCycles})
        Assert.True(hub.SensorsOnNetwork.IsActive(5))
        Assert.False(hub.SensorsOnNetwork.IsActive(1))
        Assert.Equal(0US, b.Word("GPO_CTRL"))
    End Sub

    <Fact>
    Public Sub SelectingANodeRepagesItsRegistersOnly()
        ' Only the page-1 sensor registers follow the selection; COMMAND_16K stays on page 0.
        hub.sensorSelected = 3
        Assert.Equal({3UI, 0UI}, {b.Reg("X_BUF").Page, b.Reg("COMMAND_16K").Page})
        ' Numbers outside 1 to 6 are refused: after 7 and 0 the selection and X_BUF's page are
        ' still 3. These calls run outside Dialogs, so the test also expects no message box from
        ' them.
        hub.sensorSelected = 7
        hub.sensorSelected = 0
        Assert.Equal(3, hub.sensorSelected)
        Assert.Equal(3UI, b.Reg("X_BUF").Page)
    End Sub

    <Fact>
    Public Sub NodesJoinAndLeaveTheNetwork()
        ' Every node reads the same SENS_ID word, and the tests pair an ID ending in a node's
        ' number with that node being found. &HACC3 lets node 3 join here, &HACC2 later lets
        ' detection find node 2 alone, and TestingAnAbsentNodeMarksItInactiveAndKeepsTheSelection
        ' uses &HACC3 to make node 2 absent.
        b.Word("SENS_ID") = &HACC3
        Dim shown = Bench.Dialogs(Sub() hub.SensorAdd(3))
        ' The texts are matched verbatim, including the double space the hub writes before
        ' "network".
        Assert.Equal({"Setting up sensor #3 on the  network.", "Sensor # ( 3 ) was added to the network"}, shown)
        Assert.True(hub.SensorsOnNetwork.IsActive(3))
        ' Adding writes &H2000 to COMMAND_16K with the node number in COMMAND_DATA_BUF. Removing
        ' writes &H100, and erasing writes &H8000 with the node number again.
        Assert.Equal({&H2000US, 3US}, {b.Word("COMMAND_16K"), b.Word("COMMAND_DATA_BUF")})

        shown = Bench.Dialogs(Sub() hub.SensorRemovePreserveID(3))
        Assert.Equal({"Sensor #3 removed from the network."}, shown)
        Assert.False(hub.SensorsOnNetwork.IsActive(3))
        Assert.Equal(&H100US, b.Word("COMMAND_16K"))

        ' Node 5 is marked directly so erasing has an active node to clear.
        hub.SensorsOnNetwork.setActive(5)
        shown = Bench.Dialogs(Sub() hub.SensorEraseNetID(5))
        Assert.Equal({"Sensor #5 network ID erased"}, shown)
        Assert.False(hub.SensorsOnNetwork.IsActive(5))
        Assert.Equal({&H8000US, 5US}, {b.Word("COMMAND_16K"), b.Word("COMMAND_DATA_BUF")})

        ' Detection first removes the active node 1 with its own message, then probes nodes 1 to 6
        ' in order and keeps only node 2, the one matching SENS_ID.
        hub.SensorsOnNetwork.setActive(1)
        b.Word("SENS_ID") = &HACC2
        shown = Bench.Dialogs(Sub() hub.SensorDetectAll())
        Assert.Equal({"Sensor #1 removed from the network."}.Concat(Enumerable.Range(1, 6).Select(Function(n) "Looking for sensor #" & n & " on the  network.")), shown)
        Assert.Equal({False, True, False, False, False, False}, Enumerable.Range(1, 6).Select(Function(n) hub.SensorsOnNetwork.IsActive(n)))
        ' Detection leaves the selection at 3 even though node 3 is no longer active.
        Assert.Equal(3, hub.sensorSelected)
    End Sub

    <Fact>
    Public Sub TestingAnAbsentNodeMarksItInactiveAndKeepsTheSelection()
        ' SENS_ID matches node 3, so testing node 2 fails.
        b.Word("SENS_ID") = &HACC3
        hub.SensorsOnNetwork.setActive(2)
        Dim present As Boolean = True
        Dim shown = Bench.Dialogs(Sub() present = hub.TestSensor(2))
        Assert.False(present)
        Assert.Equal({"Sensor # ( 2 ) was NOT added to the network"}, shown)
        ' A failed test clears the node's active mark. The selection stays at its default 1, and
        ' SENS_ID goes back to page 1, the page of that selection.
        Assert.False(hub.SensorsOnNetwork.IsActive(2))
        Assert.Equal(1, hub.sensorSelected)
        Assert.Equal(1UI, b.Reg("SENS_ID").Page)
    End Sub

    <Fact>
    Public Sub UpdateIntervalIsReadFlooredAndSetOnEachActiveNode()
        ' A word of 4000 with scale 5 reads as 1.952 seconds, and the same value is kept in
        ' upDateIntervalSec.
        b.Word("UPDT_INTERVAL") = 4000 : b.Word("INTERVAL_SCL") = 5
        Assert.Equal(1.952, hub.UpdateIntervalRead(), 9)
        Assert.Equal(1.952, hub.upDateIntervalSec, 9)
        ' CheckUpDateInterval replaces 249 at scale 2 by 4000 at scale 1 but leaves 250 at scale
        ' 2, so the boundary lies between those two words.
        b.Word("UPDT_INTERVAL") = 249 : b.Word("INTERVAL_SCL") = 2
        hub.CheckUpDateInterval()
        Assert.Equal({4000US, 1US}, {b.Word("UPDT_INTERVAL"), b.Word("INTERVAL_SCL")})
        b.Word("UPDT_INTERVAL") = 250 : b.Word("INTERVAL_SCL") = 2
        hub.CheckUpDateInterval()
        Assert.Equal({250US, 2US}, {b.Word("UPDT_INTERVAL"), b.Word("INTERVAL_SCL")})

        ' With only node 2 active, PeriodicModeSet(30) writes interval 30 with scale 3 and &H800
        ' to COMMAND_S. It sets the low bits of REC_CTRL1 to 1 and keeps the rest (&HF0 becomes
        ' &HF1), then reselects node 1.
        hub.SensorsOnNetwork.setActive(2)
        b.Word("REC_CTRL1") = &HF0
        hub.PeriodicModeSet(30)
        Assert.Equal({30US, 3US, &H800US, &HF1US}, {b.Word("UPDT_INTERVAL"), b.Word("INTERVAL_SCL"), b.Word("COMMAND_S"), b.Word("REC_CTRL1")})
        Assert.Equal(iVIBEcontrol.CapMode.AutomaticFFT, hub.RecordMode)
        Assert.Equal(1, hub.sensorSelected)
    End Sub

    <Fact>
    Public Sub AlarmsAreReadAndWrittenThroughThePointer()
        ' AlarmStatusRead returns the X and Y status words in that order.
        b.Word("ALM_X_STAT") = 1 : b.Word("ALM_Y_STAT") = 2
        Assert.Equal({1UI, 2UI}, hub.AlarmStatusRead())
        ' Since one word serves every node and pointer value, each entry of the table reads back
        ' these same words.
        b.Word("ALM_F_LOW") = 10 : b.Word("ALM_X_MAG1") = 11 : b.Word("ALM_Y_MAG2") = 12 : b.Word("UPDT_FLAG") = 1
        Dim table = hub.AlarmsReadAll()
        ' Four alarm entries come back. Each per-node array has seven slots: slot 0 is left 0 and
        ' slots 1 to 6 are filled, one per node.
        Assert.Equal(4, table.Length)
        Assert.Equal({0UI, 10UI, 10UI, 10UI, 10UI, 10UI, 10UI}, table(2).frequencyLow)
        Assert.Equal({0UI, 11UI, 11UI, 11UI, 11UI, 11UI, 11UI}, table(0).X1)
        Assert.Equal(12UI, table(3).Y2(6))
        ' After the reads the pointer holds &H306 and UPDT_FLAG is cleared; COMMAND_S and
        ' COMMAND_16K hold &H4000 and &H800.
        Assert.Equal({&H306US, 0US, &H4000US, &H800US}, {b.Word("ALM_PNTR"), b.Word("UPDT_FLAG"), b.Word("COMMAND_S"), b.Word("COMMAND_16K")})

        ' The changed slot is table(3), node 6. ALM_X_MAG1 ends as 99 because that entry is
        ' written last and each write replaces the one shared word.
        table(3).X1(6) = 99
        hub.sensorSelected = 4
        hub.AlarmsWrite(table)
        Assert.Equal({&H306US, 99US, 10US}, {b.Word("ALM_PNTR"), b.Word("ALM_X_MAG1"), b.Word("ALM_F_LOW")})
        ' Writing sends the selected node, 4, in COMMAND_DATA_BUF, with &H1000 to COMMAND_S and 2
        ' to COMMAND_16K.
        Assert.Equal({4US, &H1000US, 2US}, {b.Word("COMMAND_DATA_BUF"), b.Word("COMMAND_S"), b.Word("COMMAND_16K")})
    End Sub

    <Fact>
    Public Sub RecordSettingsSetTheModeBitsAndDecodeRecInfo()
        ' Each mode replaces only the low two bits of REC_CTRL1. &HFF becomes &HFE for manual time
        ' (2, 512 points), goes back to &HFF for real time (3, 116 points), and becomes &HFD for
        ' automatic FFT (1, 256 points).
        b.Word("REC_CTRL1") = &HFF
        hub.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
        Assert.Equal({&HFEUS, 512US}, {b.Word("REC_CTRL1"), CUShort(hub.BufferWidth)})
        hub.RecordMode = iVIBEcontrol.CapMode.realTimeDomain
        Assert.Equal({&HFFUS, 116US}, {b.Word("REC_CTRL1"), CUShort(hub.BufferWidth)})
        hub.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
        Assert.Equal({&HFDUS, 256US}, {b.Word("REC_CTRL1"), CUShort(hub.BufferWidth)})
        ' Reading back &H12 takes its low bits, 2, as manual time domain.
        b.Word("REC_CTRL1") = &H12
        hub.RecordControl_Read()
        Assert.Equal(iVIBEcontrol.CapMode.manualTimeDomain, hub.RecordMode)

        ' REC_INFO1 &H4800 and REC_INFO2 &H12 decode to rate option 1, range 5, average count 2
        ' and Fmax 2560.
        b.Word("REC_INFO1") = &H4800 : b.Word("REC_INFO2") = &H12
        hub.RecInfo_Read()
        Assert.Equal({1.0, 5.0, 2.0, 2560.0}, {hub.recInfo.sampleRateOpt, hub.recInfo.RangeG, hub.recInfo.AvgCnt, hub.recInfo.Fmax})
        ' SMPL_PRD &H305 gives 102.4; passing a rate returns it unchanged.
        b.Word("SMPL_PRD") = &H305
        Assert.Equal(102.4, hub.SampleRateGet(), 9)
        Assert.Equal(50.0, hub.SampleRateGet(50))
    End Sub

    <Fact>
    Public Sub CaptureReadsEachNodesBuffersScaledByRangeAndMode()
        ' In manual FFT, AquireBufData writes &H800 to COMMAND_S and 2 to COMMAND_16K. Every
        ' node's dataX is then 512 zeros, since New Double(511) has 512 elements.
        hub.RecordMode = iVIBEcontrol.CapMode.manualFFT
        hub.AquireBufData()
        Assert.Equal({&H800US, 2US}, {b.Word("COMMAND_S"), b.Word("COMMAND_16K")})
        Assert.All(Enumerable.Range(1, 6), Sub(n) Assert.Equal(New Double(511) {}, hub.Sensor(n).dataX))
        ' COMMAND_16K is cleared first so the 2 that Trigger writes can be seen.
        b.Word("COMMAND_16K") = 0
        hub.Trigger()
        Assert.Equal(2US, b.Word("COMMAND_16K"))

        ' In FFT mode the buffers are read unsigned and divided by 8 at REC_INFO1 &H800: &HFFF0
        ' gives 65520 / 8 and 400 gives 50, 256 points each. X_BUF's signed flag is True again
        ' afterwards.
        b.Word("X_BUF") = &HFFF0 : b.Word("Y_BUF") = 400 : b.Word("REC_INFO1") = &H800
        Assert.True(hub.waitForCapture())
        Assert.Equal(Enumerable.Repeat(&HFFF0 / 8, 256), hub.Sensor(1).dataX)
        Assert.Equal(Enumerable.Repeat(50.0, 256), hub.Sensor(1).dataY)
        Assert.True(b.Reg("X_BUF").IsTwosComp)

        ' Manual time at REC_INFO1 0 reads signed and unscaled: &HFFF0 gives -16 and 400 stays
        ' 400, over 512 points. With STATUS_16K &H501 only nodes 1 and 3 are read and flagged with
        ' new data, and node 2 keeps zeros.
        hub.RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
        b.Word("REC_INFO1") = 0 : b.Word("STATUS_16K") = &H501
        hub.sensorSelected = 2
        Assert.True(hub.waitForNetCapture())
        Assert.Equal(Enumerable.Repeat(-16.0, 512), hub.Sensor(1).dataX)
        Assert.Equal(Enumerable.Repeat(400.0, 512), hub.Sensor(3).dataY)
        Assert.Equal(512, hub.Sensor(2).dataX.Length)
        Assert.Equal(0.0, hub.Sensor(2).dataX.Max())
        Assert.Equal({True, False, True}, {hub.SensorsOnNetwork.hasNewData(1), hub.SensorsOnNetwork.hasNewData(2), hub.SensorsOnNetwork.hasNewData(3)})
        ' Afterwards COMMAND_16K holds &H10 and the selection is back at 2.
        Assert.Equal(&H10US, b.Word("COMMAND_16K"))
        Assert.Equal(2, hub.sensorSelected)

        ' At REC_INFO1 &HC00 the time-domain read divides by 20, so 400 becomes 20.
        b.Word("REC_INFO1") = &HC00
        hub.ReadBuffers()
        Assert.Equal(Enumerable.Repeat(20.0, 512), hub.Sensor(2).dataY)
    End Sub

    <Fact>
    Public Sub RealTimeSamplesTheSelectedAxis()
        ' Initialization sets REC_CTRL1's low bits to 3 (&H10 becomes &H13) and writes &H800 to
        ' COMMAND_S and 2 to COMMAND_16K.
        b.Word("REC_CTRL1") = &H10
        hub.RealTimeSamplingInitialize()
        Assert.Equal({&H13US, &H800US, 2US}, {b.Word("REC_CTRL1"), b.Word("COMMAND_S"), b.Word("COMMAND_16K")})
        ' Only the selected axis is read, as 116 signed samples: X gives -2, then Y through the
        ' ready-pin wait gives 5.
        b.Word("X_BUF") = &HFFFE : b.Word("Y_BUF") = 5
        hub.axisSelected = iVIBEcontrol.axis.x
        Assert.True(hub.waitForRealTimeData())
        Assert.Equal(Enumerable.Repeat(-2.0, 116), hub.Sensor(1).dataX)
        hub.axisSelected = iVIBEcontrol.axis.y
        Assert.True(hub.waitForRealTimeDataREADYPIN())
        Assert.Equal(Enumerable.Repeat(5.0, 116), hub.Sensor(1).dataY)
        ' These waits return True and leave BFspi's data-ready inactive.
        Assert.True(hub.waitForGPIOSingle())
        Assert.True(hub.waitForGPIO2LevelsX())
        Assert.True(hub.waitForDR())
        Assert.False(b.BFspi.DrActive)
        ' RealTimeStop writes &H800 to COMMAND_S and sets userCancel.
        b.Word("COMMAND_S") = 0
        hub.RealTimeStop()
        Assert.Equal(&H800US, b.Word("COMMAND_S"))
        Assert.True(hub.userCancel)
    End Sub

    <Fact>
    Public Sub StoppingFollowsTheRecordMode()
        ' In automatic FFT, writeEscape writes &H320 to COMMAND_S, and CancelOp writes &H800 and
        ' clears UPDT_FLAG.
        hub.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
        hub.writeEscape()
        Assert.Equal(&H320US, b.Word("COMMAND_S"))
        b.Word("UPDT_FLAG") = 1
        hub.CancelOp()
        Assert.Equal({&H800US, 0US}, {b.Word("COMMAND_S"), b.Word("UPDT_FLAG")})
        Assert.True(hub.userCancel)

        ' In manual FFT neither call makes any SPI transfer.
        hub.RecordMode = iVIBEcontrol.CapMode.manualFFT
        b.Word("COMMAND_S") = 0
        Dim before = b.Link.Transfers
        hub.writeEscape()
        hub.CancelOp()
        Assert.Equal(before, b.Link.Transfers)

        ' In real time, CancelOp writes &H800 as RealTimeStop does.
        hub.RecordMode = iVIBEcontrol.CapMode.realTimeDomain
        hub.CancelOp()
        Assert.Equal(&H800US, b.Word("COMMAND_S"))

        ' With nodes 2 and 5 active, stopping all takes eight transfers, leaves the same words as
        ' CancelOp and ends with node 1 selected.
        hub.SensorsOnNetwork.setActive(2)
        hub.SensorsOnNetwork.setActive(5)
        b.Word("COMMAND_S") = 0 : b.Word("UPDT_FLAG") = 1
        before = b.Link.Transfers
        Assert.True(hub.AutomaticModeStopAll())
        Assert.Equal({&H800US, 0US}, {b.Word("COMMAND_S"), b.Word("UPDT_FLAG")})
        Assert.Equal(before + 8, b.Link.Transfers)
        Assert.Equal(1, hub.sensorSelected)
    End Sub

    <Fact>
    Public Sub DataLogListsRegistersThenSamples()
        ' The log lists "Sensor #", then the record, status, alarm and time stamp registers, with
        ' STATUS under the name DIAG_STAT. A header and one row per sample follow, numbered from
        ' 1.
        b.Word("REC_INFO1") = 7 : b.Word("STATUS") = 9 : b.Word("TIME_STAMP_L") = 11
        hub.Sensor(1).dataX = {1, 2}
        hub.Sensor(1).dataY = {3, 4}
        Assert.Equal({"Sensor #,1", "REC_INFO1,7", "REC_INFO2,0", "DIAG_STAT,9", "ALM_X_STAT,0", "ALM_Y_STAT,0",
                      "ALM_X_PEAK,0", "ALM_Y_PEAK,0", "ALM_X_FREQ,0", "ALM_Y_FREQ,0", "TIME_STAMP_H,0", "TIME_STAMP_L,11",
                      "Sample #,X axis,Y axis", "1,1,3", "2,2,4"}, hub.GetDataLogText(","))

        ' In real time the log drops the registers and header and lists only the selected axis,
        ' here Y, one "number;value" row per sample.
        hub.RecordMode = iVIBEcontrol.CapMode.realTimeDomain
        hub.axisSelected = iVIBEcontrol.axis.y
        hub.Sensor(1).dataY = Enumerable.Range(0, 116).Select(Function(n) CDbl(n * 2)).ToArray()
        Assert.Equal(Enumerable.Range(0, 116).Select(Function(n) (n + 1) & ";" & (n * 2)), hub.GetDataLogText(";"))
    End Sub

    <Fact>
    Public Sub DeviceFactsDecodeTheirBcdWords()
        ' The calibration date joins the BCD digits of DAY_MONTH and YEAR: &H1215 and &H2026 give
        ' 12152026. REV &H105 gives 1.05, and endurance combines upper 2 and lower 5 as 2 × 65536
        ' + 5 = 131077.
        b.Word("DAY_MONTH") = &H1215 : b.Word("YEAR") = &H2026 : b.Word("REV") = &H105
        b.Word("PROD_ID_16K") = 16000 : b.Word("ENDURANCE_UPR") = 2 : b.Word("ENDURANCE_LWR") = 5
        Assert.Equal(12152026, hub.GetCalDate())
        Assert.Equal(1.05, hub.GetRevision())
        Assert.Equal(16000, hub.ProductNumberGet())
        Assert.Equal(131077UI, hub.ReadEndurance())
        ' bcd2dec decodes only the low four digits, so &H51234 gives 1234. It returns -1 when a
        ' digit is above 9, as with the A in &H12A4.
        Assert.Equal({1234, -1}, {hub.bcd2dec(&H51234), hub.bcd2dec(&H12A4)})
        Assert.Equal(&H1234US, hub.dec2bcd(1234))

        ' A non-decimal digit (A in YEAR, F in REV) makes the date -1 and the revision -1.0.
        ' dec2bcd accepts only 0 to 9999.
        b.Word("YEAR") = &H20A6 : b.Word("REV") = &H1F0
        Assert.Equal(-1, hub.GetCalDate())
        Assert.Equal(-1.0, hub.GetRevision())
        Assert.Throws(Of ArgumentException)(Sub() hub.dec2bcd(10000))
        Assert.Throws(Of ArgumentException)(Sub() hub.dec2bcd(-1))
    End Sub

    <Fact>
    Public Sub DeviceCommandsWriteTheirWords()
        ' UpdateFlash writes 8 to COMMAND_16K and returns only after at least 1200 ms.
        Dim took = Bench.Elapsed(Sub() hub.UpdateFlash())
        Assert.Equal(8US, b.Word("COMMAND_16K"))
        Assert.True(took >= 1200)
        ' ResetDut writes &H80 to COMMAND_16K.
        hub.ResetDut()
        Assert.Equal(&H80US, b.Word("COMMAND_16K"))
        ' writeCommand sets the command's masked bits and keeps the others, so &HF becomes &H80F;
        ' it also writes 2 to COMMAND_16K.
        b.AddCommand("Record start/stop", "COMMAND_S", &H800, &H800)
        b.Word("COMMAND_S") = &HF
        hub.writeCommand("Record start/stop")
        Assert.Equal({&H80FUS, 2US}, {b.Word("COMMAND_S"), b.Word("COMMAND_16K")})
        hub.SetupDataReady(1, True, True)
        Assert.Equal(8US, b.Word("GPO"))
        ' readSelectedAxis reads the given registers in turn for each sample, so two samples of X
        ' 3 and Y -1 come back interleaved.
        b.Word("X_BUF") = 3 : b.Word("Y_BUF") = &HFFFF
        Assert.Equal({3.0, -1.0, 3.0, -1.0}, hub.readSelectedAxis({b.Reg("X_BUF"), b.Reg("Y_BUF")}, 2))

        ' An unknown command name shows one message and makes no transfer.
        b.Word("COMMAND_16K") = 0
        Dim before = b.Link.Transfers
        Dim shown = Bench.Dialogs(Sub() hub.writeCommand("Record Mode Manual FFT"))
        Assert.EndsWith("writeCommand (Record Mode Manual FFT) was not executed.", Assert.Single(shown))
        Assert.Equal(before, b.Link.Transfers)
    End Sub
End Class
