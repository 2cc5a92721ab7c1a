''' <summary>
''' Drives a single vibration sensor by reading and writing named registers from the Reg map through
''' the Dut interface, and sends named command bits that writeCommand looks up in cmdCollection. A
''' capture runs in this order: setting RecordMode fixes BufferWidth and writes the mode command; a
''' start/stop command follows; then waitForCapture calls waitForDR and, on success, ReadBuffers.
''' ReadBuffers reads BufferWidth samples per axis and scales them by the range decoded from
''' REC_INFO1. Alarm settings are paged through ALM_PNTR as four SRO groups of six selectors, in the
''' same layout for reading and writing. Only sensor 1 exists: Sensor, sensorSelected and
''' SensorsOnNetwork are tied to it, and the network sensor operations only show message boxes.
''' </summary>
Public Class adis16223control
    Inherits System.EventArgs
    Implements iVIBEcontrol

    ''' <summary>
    ''' All register reads, writes and command writes in this class go through this interface.
    ''' </summary>
    Protected Dut As IDutInterface
    ''' <summary>
    ''' The constructor replaces this with the caller's map, so every register name used below must
    ''' exist in that map or the lookup fails at the call.
    ''' </summary>
    Protected Reg As New RegMapClasses.RegMapCollection
    ''' <summary>
    ''' flashReg, flashWord and flashDelay are read only by UpdateFlash.
    ''' </summary>
    Protected flashReg As String = "COMMAND"
    Protected flashWord As UInt32 = &H8
    Protected flashDelay As Int32 = 1200    ' milliseconds
    Protected cmdCollection As New RegMapClasses.CommandCollection
    ''' <summary>
    ''' Nothing gives the enum's default value until RecordMode is set directly or through
    ''' RecordControl_Read.
    ''' </summary>
    Protected _recordMode As iVIBEcontrol.CapMode = Nothing
    Protected _alarms As New AlarmsClass
    Protected _pollingStop As Boolean = False
    Protected _recinfo As New iVIBEcontrol.RecInfoClass
    ''' <summary>
    ''' Four slots, 0 to 3; the constructor builds objects only in slots 1 to 3, so slot 0 stays
    ''' Nothing.
    ''' </summary>
    Public AlarmStatus(3) As iVIBEcontrol.AlarmStatusClass
    Private _AutoModeOne As Boolean
    Private _userCancel As Boolean
    Private _upDateIntervalSec As Double
    Private _statusCode As Integer = 0

    Public Sub New(ByVal Reg As RegMapClasses.RegMapCollection, _
                   ByVal dutCom As IDutInterface, _
                   ByVal cmdCollection As RegMapClasses.CommandCollection, _
                   ByVal BFspi As AdisApi.iSensorSpi, ByRef SDP As AdisApi.AdisBase)
        ' Any exception in these steps is shown in a message box and swallowed, so the caller gets
        ' an object that may be only partly set up.
        Try
            Dut = dutCom
            Me.Reg = Reg
            Me.cmdCollection = cmdCollection
            Me.BFspi = BFspi
            dConSdp = SDP
            AlarmStatus(1) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(2) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(3) = New iVIBEcontrol.AlarmStatusClass

            ' _SensorsOnNetwork is built by its field initializer, which runs before this
            ' constructor body, so setActive has an object to act on.
            SensorsOnNetwork.setActive(1)
            Me.sensorSelected = 1
            ' Only slot 1 of the two-slot _sensor array is built; Sensor(0) stays Nothing, which
            ' is why sensorSelected refuses anything but 1.
            Sensor(1) = New iVIBEcontrol.SensorClass
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & "16228control.vb")
        End Try
    End Sub

    Public Sub RealTimeStop() Implements iVIBEcontrol.RealTimeStop
        ' Sends the same command key that AquireBufData and CancelOp send.
        writeCommand("Record start/stop")
    End Sub

    Public Property AutoModeOne() As Boolean Implements iVIBEcontrol.AutoModeOne
        Get
            Return _AutoModeOne
        End Get
        Set(ByVal value As Boolean)
            _AutoModeOne = value
        End Set
    End Property

    Public Property userCancel() As Boolean Implements iVIBEcontrol.userCancel
        Get
            Return _userCancel
        End Get
        Set(ByVal value As Boolean)
            _userCancel = value
        End Set
    End Property

    Public Property upDateIntervalSec() As Double Implements iVIBEcontrol.upDateIntervalSec
        Get
            Return _upDateIntervalSec
        End Get
        Set(ByVal value As Double)
            _upDateIntervalSec = value
        End Set
    End Property

    Public Function UpdateIntervalRead() As Double Implements iVIBEcontrol.UpdateIntervalRead
        ' allows external methods to define the 
        ' setting for the updateInterval - control module access only
        Dim retval As Double = 1.0
        ' Always returns 1.0 and overwrites upDateIntervalSec with 1, replacing any value set
        ' earlier through the property.
        Me._upDateIntervalSec = 1
        Return retval
    End Function

    Public Property statusCode() As Integer Implements iVIBEcontrol.statusCode
        Get
            Return _statusCode
        End Get
        Set(ByVal value As Integer)
            _statusCode = value
        End Set
    End Property

    Private _axisSelected As iVIBEcontrol.axis = Nothing
    Public Property axisSelected() As iVIBEcontrol.axis Implements iVIBEcontrol.axisSelected
        Get
            Return _axisSelected
        End Get
        Set(ByVal value As iVIBEcontrol.axis)
            _axisSelected = value
        End Set
    End Property

    ''' <summary>
    ''' Two slots, indexes 0 and 1; the code here only ever uses index 1.
    ''' </summary>
    Private _sensor(1) As iVIBEcontrol.SensorClass
    Public Property Sensor() As iVIBEcontrol.SensorClass() Implements iVIBEcontrol.Sensor
        Get
            Return _sensor
        End Get
        Set(ByVal value As iVIBEcontrol.SensorClass())
            _sensor = value
        End Set
    End Property

    'SDP connector variables
    Private _SDP As AdisApi.AdisBase
    Public Property dConSdp() As AdisApi.AdisBase Implements iVIBEcontrol.dConSdp
        Get
            Return _SDP
        End Get
        Set(ByVal value As AdisApi.AdisBase)
            _SDP = value
        End Set
    End Property

    Public Sub PeriodicModeSet(ByVal upDateValue As Integer) Implements iVIBEcontrol.PeriodicModeSet
        'nothing is done here
    End Sub

    Public Sub Trigger() Implements iVIBEcontrol.Trigger
        'nothing is done here
    End Sub

    ''' <summary>
    ''' Always returns False without touching the device, so any caller waiting on a network capture
    ''' gets a failure at once.
    ''' </summary>
    Public Function waitForNetCapture() As Boolean Implements iVIBEcontrol.waitForNetCapture
        Dim errMsg As String = "ERROR:   16228 Control module" & vbNewLine
        errMsg += "16228 cannot WaitForNetCapture."
        Return False
    End Function

    Public Function waitForRealTimeData() As Boolean Implements iVIBEcontrol.waitForRealTimeData
        'data available after here - build the capture

        Dim retval As Boolean = False
        ' Always returns True without touching the device; waitForRealTimeDataREADYPIN returns the
        ' same result.
        retval = True
        Return retval
    End Function

    Public Function waitForRealTimeDataREADYPIN() As Boolean Implements iVIBEcontrol.waitForRealTimeDataREADYPIN
        Return waitForRealTimeData()
    End Function

    Private _sensorSelected As Integer = 1
    Public Property sensorSelected() As Integer Implements iVIBEcontrol.sensorSelected
        Get
            Return _sensorSelected
        End Get
        Set(ByVal value As Integer)
            ' Any value but 1 leaves the selection unchanged and only warns, which keeps
            ' Sensor(sensorSelected) pointing at the one built SensorClass.
            If value = 1 Then
                _sensorSelected = value
            Else
                Dim msg As String
                msg = "ERROR:   16228 Control module" & vbNewLine
                msg += "16228 cannot select sensor ( " & value.ToString & " )"
                MsgBox(msg, MsgBoxStyle.Exclamation)
            End If
        End Set
    End Property

    Private _SensorsOnNetwork As New iVIBEcontrol.SensorOnNetworkClass
    Public Property SensorsOnNetwork() As iVIBEcontrol.SensorOnNetworkClass Implements iVIBEcontrol.SensorsOnNetwork
        Get
            Return _SensorsOnNetwork
        End Get
        Set(ByVal value As iVIBEcontrol.SensorOnNetworkClass)
            _SensorsOnNetwork = value
        End Set
    End Property

    Private _BFspi As AdisApi.iSensorSpi
    Public Property BFspi As AdisApi.iSensorSpi Implements iVIBEcontrol.BFspi
        Get
            Return _BFspi
        End Get
        Set(ByVal value As AdisApi.iSensorSpi)
            _BFspi = value
        End Set
    End Property

    Public Property Alarms() As AlarmsClass Implements iVIBEcontrol.Alarms
        Get
            Return _alarms
        End Get
        Set(ByVal value As AlarmsClass)
            _alarms = value
        End Set
    End Property

    Public Property recInfo() As iVIBEcontrol.RecInfoClass Implements iVIBEcontrol.recInfo
        Get
            Return _recinfo
        End Get
        Set(ByVal value As iVIBEcontrol.RecInfoClass)
            _recinfo = value
        End Set
    End Property

    ''' <summary>
    ''' reads masked and decodes the Alarm status registers
    ''' </summary>
    ''' <returns>a 3 element list for x,y,z axes</returns>
    ''' <remarks></remarks>
    Public Function AlarmStatusRead() As List(Of UInt32) Implements iVIBEcontrol.AlarmStatusRead
        ' Returns the three raw register values unmasked and undecoded, with X at index 0, Y at 1
        ' and Z at 2.
        Dim retStat As New List(Of UInt32)
        Dim Status(2) As UInt32

        Status(0) = Dut.ReadUnsigned(Me.Reg("ALM_X_STAT"))
        Status(1) = Dut.ReadUnsigned(Me.Reg("ALM_Y_STAT"))
        Status(2) = Dut.ReadUnsigned(Me.Reg("ALM_Z_STAT"))

        retStat.Add(Status(0))
        retStat.Add(Status(1))
        retStat.Add(Status(2))
        Return retStat
    End Function

    Public Overridable Function AlarmsReadAll() As AlarmsClass.LsbValuesArray() Implements iVIBEcontrol.AlarmsReadAll
        ' Four elements, one per SRO option 0 to 3; the loop replaces the objects created here
        ' with those returned by AlarmsReadSRO.
        Dim retVal(3) As AlarmsClass.LsbValuesArray

        retVal(0) = New AlarmsClass.LsbValuesArray
        retVal(1) = New AlarmsClass.LsbValuesArray
        retVal(2) = New AlarmsClass.LsbValuesArray
        retVal(3) = New AlarmsClass.LsbValuesArray
        ' optimizes setting of SRO
        For i As Integer = 0 To 3
            retVal(i) = AlarmsReadSRO(i)
        Next 'SRO

        Return retVal
    End Function

    Public Function AlarmsReadSRO(ByVal SROpt As Integer) As AlarmsClass.LsbValuesArray Implements iVIBEcontrol.AlarmsReadSRO
        Dim AlmWord As UInt32 = 0
        Dim Selector As UInt32
        Dim Sro As UInt32 = 0
        Dim frequencyLow As UInt32 = 0
        Dim frequencyHigh As UInt32 = 0
        Dim Parm1 As UInt32 = 0
        Dim Parm2 As UInt32 = 0
        Dim retVal As New AlarmsClass.LsbValuesArray


        ' Selector runs from 1 to 6, so only indexes 1 to 6 of each LsbValuesArray array are
        ' filled; index 0 keeps whatever the new object holds.
        For Selector = 1 To 6
            ' build pointer
            Sro = SROpt * 256
            ' SRO sits in the high byte and the selector in the low byte, for example SROpt 2 and
            ' Selector 5 give 512 Or 5 = 517 (&H205); the pointer write and a COMMAND write of 1
            ' << 14 (&H4000) come before this selector's reads.
            AlmWord = Sro Or Selector
            '***** start Command sequence ***
            ' write to the pointer
            Dut.WriteUnsigned(Me.Reg("ALM_PNTR"), AlmWord)
            'Command = set bit 15
            Dut.WriteUnsigned(Me.Reg("COMMAND"), 1 << 14)
            ' read associated cell
            frequencyLow = Dut.ReadUnsigned(Me.Reg("ALM_F_LOW"))
            ' Eight registers are read after each pointer and command pair, so one call makes 12
            ' writes and 48 reads.
            retVal.frequencyLow(Selector) = frequencyLow
            frequencyHigh = Dut.ReadUnsigned(Me.Reg("ALM_F_HIGH"))
            retVal.frequencyHigh(Selector) = frequencyHigh
            Parm1 = Dut.ReadUnsigned(Me.Reg("ALM_X_MAG1"))
            retVal.X1(Selector) = Parm1
            Parm2 = Dut.ReadUnsigned(Me.Reg("ALM_X_MAG2"))
            retVal.X2(Selector) = Parm2
            Parm1 = Dut.ReadUnsigned(Me.Reg("ALM_Y_MAG1"))
            retVal.Y1(Selector) = Parm1
            Parm2 = Dut.ReadUnsigned(Me.Reg("ALM_Y_MAG2"))
            retVal.Y2(Selector) = Parm2
            Parm1 = Dut.ReadUnsigned(Me.Reg("ALM_Z_MAG1"))
            retVal.Z1(Selector) = Parm1
            Parm2 = Dut.ReadUnsigned(Me.Reg("ALM_Z_MAG2"))
            retVal.Z2(Selector) = Parm2
        Next
        Return retVal
    End Function

    Public Overridable Sub AlarmsWrite(ByVal aLsbs() As AlarmsClass.LsbValuesArray) Implements iVIBEcontrol.AlarmsWrite
        ' writes all the alarm bits
        Dim AlmWord As UInt32 = 0
        Dim Selector As Integer = 0
        Dim Sro As UInt32 = 0

        ' set up array and const reg
        ' write all the default values to the const registers
        ' NOW RESTORE All SELECTORS
        Dut.WriteUnsigned(Me.Reg("COMMAND"), 1 << 9)
        ' COMMAND gets 1 << 9 (&H200) once, followed by a fixed 220 ms pause, before any alarm
        ' pointer is written.
        System.Threading.Thread.Sleep(220)
        ' aLsbs needs indexes 0 to 3, each with arrays reaching index 6. The pointer layout
        ' matches AlarmsReadSRO, so the output of AlarmsReadAll can be written back unchanged.
        For i As Integer = 0 To 3
            For Selector = 1 To 6
                ' build pointer
                Sro = i * 256
                AlmWord = Sro Or Selector
                ' write to the pointer
                Dut.WriteUnsigned(Me.Reg("ALM_PNTR"), AlmWord)
                Dut.WriteUnsigned(Me.Reg("ALM_F_LOW"), aLsbs(i).frequencyLow(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_F_HIGH"), aLsbs(i).frequencyHigh(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_X_MAG1"), aLsbs(i).X1(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_X_MAG2"), aLsbs(i).X2(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_Y_MAG1"), aLsbs(i).Y1(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_Y_MAG2"), aLsbs(i).Y2(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_Z_MAG1"), aLsbs(i).Z1(Selector))
                Dut.WriteUnsigned(Me.Reg("ALM_Z_MAG2"), aLsbs(i).Z2(Selector))
                ' After the eight values for each pointer, COMMAND gets 1 << 12 (&H1000) and a 20
                ' ms pause. The 24 pointers give 241 register writes and at least 220 + 24 × 20 =
                ' 700 ms of sleeping per call.
                Dut.WriteUnsigned(Me.Reg("COMMAND"), 1 << 12)
                System.Threading.Thread.Sleep(20)
            Next
        Next
    End Sub

    Public Sub RecInfo_Read() Implements iVIBEcontrol.RecInfo_Read
        Dim RecInfo1 As UInt32
        Dim RecInfo2 As UInt32

        ' Both words are read before decoding, and RecInfo_Decode stores its results in recInfo,
        ' which ReadBuffers then reads for scaling.
        RecInfo1 = Dut.ReadUnsigned(Me.Reg("REC_INFO1"))
        RecInfo2 = Dut.ReadUnsigned(Me.Reg("REC_INFO2"))
        RecInfo_Decode(RecInfo1, RecInfo2)
    End Sub

    Public Sub RecInfo_Decode(ByVal Info1 As UInt32, ByVal Info2 As UInt32) Implements iVIBEcontrol.RecInfo_Decode
        Dim mask As Double
        Dim decodeRcc As Double
        Dim rcc As Double

        ' sampe rate code and range in g
        mask = &HC000
        ' Bits 15:14 give the sample rate option and bits 11:10 the range code; for example Info1
        ' = &H8C00 gives &H8000 / 16384 = 2 and &HC00 / 1024 = 3, so RangeG becomes 20.
        recInfo.sampleRateOpt = (Info1 And mask) / 16384
        mask = &HC00
        rcc = (Info1 And mask) / 1024
        decodeRcc = rcc
        ' The four cases cover every value of the two-bit field, so RangeG is always set to 1, 5,
        ' 10 or 20.
        Select Case decodeRcc
            Case 0
                recInfo.RangeG = 1
            Case 1
                recInfo.RangeG = 5
            Case 2
                recInfo.RangeG = 10
            Case 3
                recInfo.RangeG = 20
        End Select
        '  Number of averages in status word 1 used n= 2^n('N' in code is the number of averages))
        '    Average count
        mask = &HF
        ' AvgCnt is the low four bits, 0 to 15.
        recInfo.AvgCnt = Info2 And mask
        Dim BwMax As Single = 10240.0
        ' Fmax halves for each count, for example AvgCnt 3 gives 10240 / 8 = 1280 and AvgCnt 15
        ' gives 0.3125.
        recInfo.Fmax = BwMax / 2 ^ recInfo.AvgCnt
    End Sub

    ''' <summary>
    ''' Uses the same code to g-range mapping as RecInfo_Decode, but any code outside 0 to 3 falls
    ''' back to 1.
    ''' </summary>
    Private Function decodeCTRL2range(ByVal rcc As Double) As Integer
        Dim retVal As Integer
        Select Case rcc
            Case 0
                retVal = 1
            Case 1
                retVal = 5
            Case 2
                retVal = 10
            Case 3
                retVal = 20
            Case Else
                retVal = 1
        End Select
        Return retVal
    End Function

    Public Overridable Function readSelectedAxis(ByVal reglist As System.Collections.Generic.IEnumerable(Of RegMapClasses.RegClass), ByVal nSamples As UInt32) As Double() Implements iVIBEcontrol.readSelectedAxis
        ' reads from only the selected registers in the reglist.  Determines the display range, etc.
        ' uses a PAGE register if the DUT includes any
        Dim retVal(-1) As Double

        ' The empty array declared above is replaced by whatever ReadScaledValue returns for the
        ' listed registers.
        retVal = Dut.ReadScaledValue(reglist, nSamples)
        Return retVal
    End Function

    Public Sub RecordControl_Read() Implements iVIBEcontrol.RecordControl_Read
        'RecordMode Decoded
        Dim decodeRecordMode As UInt32
        decodeRecordMode = Dut.ReadUnsigned(Me.Reg("REC_CTRL1"))
        ' Only the low two bits choose the mode. Each assignment goes through the RecordMode
        ' setter, so reading this register also shows its message box, changes BufferWidth and
        ' writes the matching mode command back to the device.
        Select Case decodeRecordMode And &H3
            Case 0
                RecordMode = iVIBEcontrol.CapMode.manualFFT
            Case 1
                RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
            Case 2
                RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
            Case 3
                RecordMode = iVIBEcontrol.CapMode.realTimeDomain
        End Select

    End Sub

    Public Property RecordMode() As iVIBEcontrol.CapMode Implements iVIBEcontrol.RecordMode
        Get
            Return _recordMode
        End Get
        Set(ByVal value As iVIBEcontrol.CapMode)
            ' The message box appears on every set, including from RecordControl_Read. A value
            ' outside the four cases is stored, but BufferWidth and the device are left unchanged.
            MsgBox("Refer to data sheet to define 223 capture modes")
            Me._recordMode = value
            Select Case value
                Case iVIBEcontrol.CapMode.realTimeDomain
                    Me.BufferWidth = 1
                    writeCommand("Record Mode Real Time")
                Case iVIBEcontrol.CapMode.manualFFT
                    BufferWidth = 511
                    writeCommand("Record Mode Manual FFT")
                Case iVIBEcontrol.CapMode.AutomaticFFT
                    BufferWidth = 511
                    writeCommand("Record Mode Automatic FFT")
                Case iVIBEcontrol.CapMode.manualTimeDomain
                    Me.BufferWidth = 256
                    writeCommand("Record Mode Manual Time")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The default of 256 matches the manual time-domain width until RecordMode is set.
    ''' </summary>
    Protected _bufferWidth As Integer = 256
    Public Property BufferWidth() As Integer Implements iVIBEcontrol.BufferWidth
        Get
            Return _bufferWidth
        End Get
        Set(ByVal value As Integer)
            _bufferWidth = value
        End Set
    End Property

    Public Overridable Sub writeEscape() Implements iVIBEcontrol.writeEscape
        Dut.WriteRegByte(232, 232)
    End Sub

    ' ================================================================================================
    ' ===== capture process  ==================================================================

    Public Sub RealTimeSamplingInitialize() Implements iVIBEcontrol.RealTimeSamplingInitialize
        ' reads the selected real time axis.
        'write command "record mode =11"
        writeCommand("Record Mode Real Time")
        ' Reads 116 scaled samples of the chosen axis and always stores them in dataX. Any other
        ' axis value reads nothing and leaves dataX as it was.
        Select Case axisSelected
            Case iVIBEcontrol.axis.x
                Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Me.Reg("X_BUF"), 116)
            Case iVIBEcontrol.axis.y
                Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Me.Reg("Y_BUF"), 116)
            Case iVIBEcontrol.axis.z
                Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Me.Reg("Z_BUF"), 116)
        End Select
    End Sub

    Public Function CancelOp() As Boolean Implements iVIBEcontrol.CancelOp ' needed for ftdi code exit
        ' userCancel is set before the command is sent, so a waitForGPIO loop running on another
        ' thread can exit. The function always returns True, even when writeCommand reports a
        ' failure.
        userCancel = True
        writeCommand("Record start/stop")
        Return True
    End Function

    Public Overridable Sub AquireBufData() Implements iVIBEcontrol.AquireBufData
        ' Only sends the command; the samples are fetched later by ReadBuffers, reached through
        ' waitForCapture.
        writeCommand("Record start/stop")
    End Sub


    ' ===== end capture process ==========================================================
    ' ===================================================================================================

    Public Sub initializeDUT(ByVal prodNumber As Integer, ByRef Spi As AdisApi.iSensorSpi) Implements iVIBEcontrol.initializeDUT
        'Perform appropriate device reset/initialization functions
        '   Check the PROD_ID register
        Dim errMsg As String = ""
        Dim prodId As UInt32
        errMsg = "223 returns time domain data only." & vbNewLine
        errMsg += "Buffer size is configurable 64, 128, 265, 512" & vbNewLine
        errMsg += "see table 15 in the data sheet." & vbNewLine
        errMsg += "No 223 functionality has been programed." & vbNewLine
        errMsg += "223 CMD file will need to be edited."
        ' This box is shown on every call before the ID check. errMsg keeps this text, so a
        ' mismatch message repeats it ahead of the mismatch details.
        MsgBox(errMsg, MsgBoxStyle.Exclamation)

        prodId = Dut.ReadUnsigned(Me.Reg("PROD_ID"))
        ' On a mismatch the method exits before changing Spi or SensorsOnNetwork.
        If prodId <> prodNumber Then
            errMsg += "The selected device number, " & prodNumber.ToString & ", does not match" & vbNewLine
            errMsg += "the PROD_ID register value, " & prodId.ToString & ", read from the device."
            errMsg += vbNewLine & vbNewLine & "Cannot complete DUT initialization."
            errMsg += vbNewLine & vbNewLine & "Please check your device selection."
            MsgBox(errMsg, MsgBoxStyle.Critical)
            Exit Sub
        End If

        'Comment out the following when running wavecaptureTester
        'Default data ready
        Spi.SclkFrequency = 1000000
        ' The clock and stall settings go to the passed Spi only after the PROD_ID check has
        ' passed.
        Spi.StallCycles = 50
        'Default GPIO for data ready
        'finished in DutInterface
        Me.SensorsOnNetwork.setActive(1)
    End Sub

    ' ==================16222 & 16223 specific ============================

    Public Function waitForCapture(Optional ByVal TwoLevels As Boolean = False) As Boolean Implements iVIBEcontrol.waitForCapture
        ' waits for data ready
        ' then collects data
        Dim retVal As Boolean = False


        ' set cfg_ready
        retVal = waitForDR()
        ' When waitForDR fails, the buffers are not read and the sensor's existing data stays in
        ' place.
        If retVal = False Then
            Return False
        End If
        ReadBuffers()
        Return retVal
    End Function

    Public Sub ReadBuffers() Implements iVIBEcontrol.ReadBuffers
        Dim LsbG As Double = 1.0
        Dim twosComp As Boolean
        ' FFT modes read the buffers as unsigned and every other mode as two's complement. The
        ' flag is set on the shared Reg entries, so it affects every reader of these registers
        ' until it is reset below.
        twosComp = True
        If (Me.RecordMode = iVIBEcontrol.CapMode.manualFFT) Or _
           (Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT) Then
            twosComp = False
        End If
        Me.Reg("X_BUF").isTwosComp = twosComp
        Me.Reg("Y_BUF").isTwosComp = twosComp
        Me.Reg("Z_BUF").isTwosComp = twosComp

        ' Each axis reads BufferWidth samples, for example 256 in manual time-domain mode or 511
        ' in the FFT modes.
        Me.Sensor(Me.sensorSelected).dataX = Dut.ReadScaledValue(Me.Reg("X_BUF"), CUInt(Me.BufferWidth))
        Me.Sensor(Me.sensorSelected).dataY = Dut.ReadScaledValue(Me.Reg("Y_BUF"), CUInt(Me.BufferWidth))
        Me.Sensor(Me.sensorSelected).dataZ = Dut.ReadScaledValue(Me.Reg("Z_BUF"), CUInt(Me.BufferWidth))

        ' RecInfo_Read runs after the buffers are read, so LsbG follows the range the device
        ' reports now, not an earlier cached one.
        RecInfo_Read()
        Select Case Me.recInfo.RangeG
            Case 1
                ' Wider ranges get a larger LsbG, for example RangeG 1 gives 20 / 1024 =
                ' 0.01953125. If the code is unknown, LsbG stays 1.0 after the message and the
                ' data passes through unscaled.
                LsbG = 20 / 1024
            Case 5
                LsbG = 4 / 1024
            Case 10
                LsbG = 2 / 1024
            Case 20
                LsbG = 1 / 1024
            Case Else
                MsgBox("unknown Rec_Ctrl1 code")
        End Select

        If (Me.RecordMode = iVIBEcontrol.CapMode.manualFFT) Or _
           (Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT) Then
            ' FFT modes double the step, for example RangeG 5 goes from 4 / 1024 to 8 / 1024.
            LsbG *= 2
        End If
        ' Each array must hold at least BufferWidth elements. Dividing by LsbG turns, for example,
        ' 0.5 at RangeG 5 (LsbG 4 / 1024) into 128, or into 64 in an FFT mode.
        For index As Int32 = 0 To Me.BufferWidth - 1
            Me.Sensor(Me.sensorSelected).dataX(index) /= LsbG
            Me.Sensor(Me.sensorSelected).dataY(index) /= LsbG
            Me.Sensor(Me.sensorSelected).dataZ(index) /= LsbG
        Next

        'Reset the 223's twosComp
        Me.Reg("X_BUF").isTwosComp = True
        ' All three are set True whatever they were before the call, so later reads through the
        ' shared entries, such as in RealTimeSamplingInitialize, decode signed again.
        Me.Reg("Y_BUF").isTwosComp = True
        Me.Reg("Z_BUF").isTwosComp = True
    End Sub

    Public Function GetCalDate() As Integer Implements iVIBEcontrol.GetCalDate
        ' optimizes it a bit by reading consecutive registers once
        Dim elem() As RegMapClasses.RegClass
        Dim val() As UInt32
        Dim day As Integer
        Dim year As Integer

        ReDim elem(1)
        elem(0) = Me.Reg("DAY_MONTH")
        elem(1) = Me.Reg("YEAR")
        ' The array overload returns the values in the same order as elem, so val(0) is DAY_MONTH
        ' and val(1) is YEAR.
        val = Dut.ReadUnsigned(elem)
        day = bcd2dec(val(0))
        year = bcd2dec(val(1))

        ' If either word has a nibble above 9, the result is -1; otherwise, for example, &H0102
        ' and &H0304 decode to 102 and 304, giving 10000 × 102 + 304 = 1020304.
        If (day < 0) Or (year < 0) Then
            Return -1
        Else
            Return 10000 * day + year
        End If
    End Function

    Public Overridable Function SampleRateGet(Optional ByVal externalFrequency As Double = 0) As Double Implements iVIBEcontrol.SampleRateGet

        Dim codeExp As Double
        Dim retVal As Double

        ' Any externalFrequency above zero is returned unchanged and the device is not read.
        If externalFrequency <= 0 Then
            'read the current array frequency from the DUT register
            codeExp = (Dut.ReadUnsigned(Me.Reg("SMPL_PRD")) And &HFF00) / &H100
            ' The exponent is the high byte of SMPL_PRD; for example &H0300 gives 3 and 819.2 / 8
            ' = 102.4, while a zero byte gives 819.2.
            retVal = 819.2 / (2 ^ codeExp)
        Else : retVal = externalFrequency
        End If

        Return retVal
    End Function

    Public Function GetDataLogText(ByVal delim As String) As List(Of String) Implements iVIBEcontrol.GetDataLogText
        Dim retStrings As New List(Of String)
        Dim regData As UInt32

        ' Four header lines come first, each holding the register name, the delimiter and the raw
        ' value in decimal, followed by a column header line.
        regData = Dut.ReadUnsigned(Me.Reg("REC_INFO1"))
        retStrings.Add("REC_INFO1" & delim & regData.ToString)
        regData = Dut.ReadUnsigned(Me.Reg("REC_INFO2"))
        retStrings.Add("REC_INFO2" & delim & regData.ToString)
        regData = Dut.ReadUnsigned(Me.Reg("TIME_STAMP_H"))
        retStrings.Add("TIME_STAMP_H" & delim & regData.ToString)
        regData = Dut.ReadUnsigned(Me.Reg("TIME_STAMP_L"))
        retStrings.Add("TIME_STAMP_L" & delim & regData.ToString)

        retStrings.Add("Sample #" & delim & "X axis" & delim & "Y axis" & delim & "Z axis")

        Dim x As Double
        Dim y As Double
        Dim z As Double
        Dim cnt As Integer = 0
        ' The row count comes from dataX alone, so dataY and dataZ must be at least as long. Rows
        ' are numbered from 1, for example "1,x,y,z" when delim is a comma.
        For i As Integer = 0 To Sensor(Me.sensorSelected).dataX.Length - 1
            x = Sensor(Me.sensorSelected).dataX(i)
            y = Sensor(Me.sensorSelected).dataY(i)
            z = Sensor(Me.sensorSelected).dataZ(i)
            cnt = i + 1
            retStrings.Add(cnt.ToString & delim & x.ToString & delim & y.ToString & delim & z.ToString)
        Next

        Return retStrings
    End Function

    Public Function GetRevision() As Double Implements iVIBEcontrol.GetRevision
        Dim Revision As Integer
        ' REV is decoded as BCD and then divided by 100, so &H0105 becomes 105 and returns 1.05; a
        ' nibble above 9 returns -1.
        Revision = bcd2dec(Dut.ReadUnsigned(Me.Reg("REV")))
        If Revision < 0 Then
            Return -1
        Else
            Return Revision / 100
        End If
    End Function

    Public Overridable Function ProductNumberGet() As Integer Implements iVIBEcontrol.ProductNumberGet
        ' reads the product number
        Dim prodId As Integer

        prodId = Dut.ReadUnsigned(Me.Reg("PROD_ID"))
        Return prodId
    End Function

    Public Sub UpdateFlash() Implements iVIBEcontrol.UpdateFlash
        ' commands the device to do a flash update
        Dut.WriteUnsigned(Me.Reg(flashReg), flashWord)
        ' The calling thread blocks for flashDelay, 1200 ms, before returning.
        System.Threading.Thread.Sleep(flashDelay)
    End Sub

    Public Function ReadEndurance() As System.UInt32 Implements iVIBEcontrol.ReadEndurance
        Dim elem() As RegMapClasses.RegClass
        Dim val() As UInt32
        ReDim elem(1)
        elem(0) = Me.Reg("ENDURANCE_UPR")
        elem(1) = Me.Reg("ENDURANCE_LWR")
        val = Dut.ReadUnsigned(elem)
        ' UPR forms the high 16 bits and LWR the low 16 bits; for example 1 and 2 give &H00010002
        ' = 65538.
        Return (val(0) << 16 Or val(1))
    End Function

    Public Overridable Sub SetupDataReady(ByVal dio As Integer, ByVal Enable As Boolean, ByVal Polarity As Boolean) Implements iVIBEcontrol.SetupDataReady
        ' dio is the DIO line that will be used for data ready
        ' enable = true to select that DIO line for data ready
        ' polarity = TRUE for active high
        Dim valCtrl As UInt32

        ' The range check comes before any register access, so a bad dio leaves MSC_CTRL
        ' untouched.
        If dio < 1 Or dio > 2 Then
            Throw New System.ArgumentException("DIO must be in the range 1 to 2.")
        End If

        ' clear all data ready bits
        valCtrl = Dut.ReadUnsigned(Me.Reg("MSC_CTRL")) And &HFFF8
        ' set the new bits
        If Enable = True Then valCtrl = valCtrl Or &H4
        If Polarity = True Then valCtrl = valCtrl Or &H2
        ' The low three bits are rebuilt, with bit 2 for enable, bit 1 for polarity and bit 0 for
        ' dio - 1. For example, reading &H1234 with dio 2, enabled and active high gives &H1230 Or
        ' 4 Or 2 Or 1 = &H1237.
        valCtrl = valCtrl Or (dio - 1)
        ' write to MCS_CTRL
        Dut.WriteUnsigned(Me.Reg("MSC_CTRL"), valCtrl)
    End Sub

    Public Overridable Sub EnableExternalTrigger(ByVal enable As Boolean) Implements iVIBEcontrol.EnableExternalTrigger
        'nothing
    End Sub

    Public Sub ResetDut() Implements iVIBEcontrol.ResetDut
        ' Writes 1 << 7 (&H80) to COMMAND and returns at once, with no delay after the write.
        Dut.WriteUnsigned(Me.Reg("COMMAND"), 1 << 7)
    End Sub

    ''' <summary>
    ''' uses the Command collection to identify the specific command bit to be written and the delay
    ''' before continuing to the next step.  The Command name is registered in the collection.  The
    ''' name is in the cmd file.
    ''' </summary>
    ''' <param name="cmdKey">keyword for the command to be issued (use same name as in cmd file)</param>
    ''' <remarks></remarks>
    Public Overridable Sub writeCommand(ByVal cmdKey As String) Implements iVIBEcontrol.writeCommand
        Dim oneCmd As RegMapClasses.CommandClass = Nothing
        Try
            ' The command entry names its own register through RegLabel. A missing key, a missing
            ' register or a failed write is reported in a message box and swallowed, so callers
            ' such as CancelOp carry on as if the command had been sent.
            oneCmd = Me.cmdCollection(cmdKey)
            Dim cmdReg As RegMapClasses.RegClass
            cmdReg = Me.Reg(oneCmd.RegLabel)
            Dut.WriteCommand(cmdReg, oneCmd)
        Catch ex As Exception
            Dim msg As String = vbNewLine & "writeCommand (" & cmdKey & ") was not executed."
            MsgBox(ex.Message & msg, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function waitForDR() As Boolean Implements iVIBEcontrol.waitForDR
        ' allows developer to select capture process by waiting until the data collection is done before starting
        ' data collection

        Dim retVal As Boolean = True

        ' Data-ready handling is switched on before the read and switched off again after it. The
        ' Try catches every exception, so DrActive is reset on both paths.
        BFspi.DrPolarity = False
        BFspi.DrActive = True

        Dim regList As New RegMapClasses.RegMapCollection
        regList.Add(Me.Reg("PROD_ID"))

        Try
            ' The PROD_ID value is discarded; only whether the read completes without throwing
            ' decides the result.
            Dut.ReadUnsigned(regList, 1)
        Catch ex As Exception
            retVal = False
        End Try

        BFspi.DrActive = False
        Return retVal
    End Function

    Public Function waitForGPIO() As Boolean Implements iVIBEcontrol.waitForGPIO
        ' waits for data ready
        ' allows developer to select capture process by waiting until the data collection is done before starting
        ' data collection
        Dim retVal As Boolean = True

        Dim SDP As AdisApi.AdisBase
        Dim Drdy As sdpApi1.Gpio
        Dim dataReadyBit As gpioBit

        ' Bit 2 of connector A is first configured as an output through the Gpio object and then
        ' switched to an input through the gpioBit wrapper before polling starts.
        SDP = Me.dConSdp
        Drdy = SDP.NewGpio(sdpApi1.SdpConnector.ConA)
        Drdy.configOutput(2)
        dataReadyBit = New gpioBit(Drdy, 2)
        dataReadyBit.configInput()

        Dim passCount As Int32 = 0

        Dim loopVar As Boolean = True
        ' userCancel is cleared first so that a stale cancel cannot end the wait at once. The loop
        ' has no upper bound: passCount only counts passes. If the pin stays high, only another
        ' thread setting userCancel, as CancelOp does, ends the loop. The function returns True
        ' only when the pin read low.
        userCancel = False
        Do
            loopVar = dataReadyBit.Read
            passCount += 1
        Loop Until loopVar = False Or userCancel

        retVal = Not loopVar
        Return retVal
    End Function

    Public Overridable Sub configGPIOdataReady() Implements iVIBEcontrol.configGPIOdataReady
        '111216 no code needed cfg_rdy is CONA bit 2
        ' polarity is active high no code needed to set this up.
    End Sub
    ''' <summary>
    ''' This sensor and the three below it only show a message box and leave the device and sensor
    ''' state unchanged.
    ''' </summary>
    Public Sub SensorAdd(ByVal sNum As Integer) Implements iVIBEcontrol.SensorAdd
        MsgBox("adis16228 cannot add sensors", MsgBoxStyle.Critical)
    End Sub
    Public Sub SensorRemovePreserveID(ByVal sNum As Integer) Implements iVIBEcontrol.SensorRemovePreserveID
        MsgBox("adis16228 cannot remove sensors", MsgBoxStyle.Critical)
    End Sub
    Public Sub SensorEraseNetID(ByVal sNum As Integer) Implements iVIBEcontrol.SensorEraseNetID
        MsgBox("adis16228 cannot release sensors", MsgBoxStyle.Critical)
    End Sub
    Public Sub SensorDetectAll() Implements iVIBEcontrol.SensorDetectAll
        MsgBox("adis16228 cannot detect all sensors", MsgBoxStyle.Critical)
    End Sub

    Public Function bcd2dec(ByVal word As UInt32) As Integer Implements iVIBEcontrol.bcd2dec
        Dim dec As Integer = 0
        Dim temp As Integer
        Dim ii As UInt32 = 0
        ' Four nibbles are taken from low to high, for example &H1234 gives 4 + 3 × 10 + 2 × 100 +
        ' 1 × 1000 = 1234. Any nibble above 9, as in &H12A4, returns -1, and bits above 15 are
        ' ignored.
        For ii = 0 To 3
            temp = word And &HF
            If temp > 9 Then
                Return -1
            End If
            dec += temp * CInt(10 ^ ii)
            word = word >> 4
        Next
        bcd2dec = dec
    End Function

    Public Function dec2bcd(ByVal dec As Integer) As UInt16 Implements iVIBEcontrol.dec2bcd
        Dim BCD As UInt16 = 0
        If dec < 0 Or dec > 9999 Then
            Throw New System.ArgumentException("Value passed to dec2bcd out of range. Valid range is 0<=dec<=9999")
        End If

        Dim temp As UInt16
        ' Decimal digits are packed from the lowest up, four bits each, so 1234 becomes &H1234 and
        ' 7 becomes &H0007. The shift is 0, 4, 8 or 12, which stays within the 16-bit result.
        For i As Integer = 0 To 3
            temp = Convert.ToUInt16(dec Mod 10)
            BCD = BCD Or (temp << ((i * 4) And &HF))
            dec \= 10
        Next

        dec2bcd = BCD
    End Function

    ''' <summary>
    ''' Blocks the calling thread for ms milliseconds; a value of zero only gives up the rest of the
    ''' thread's time slice.
    ''' </summary>
    Protected Sub Delay(ByVal ms As Integer)
        'Delays for the specified number of milli-seconds.
        System.Threading.Thread.Sleep(ms)
    End Sub

End Class
