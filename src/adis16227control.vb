' Drives a single-sensor vibration device through an IDutInterface: it reads and writes registers
' looked up by name in a register map, issues named commands from a command collection, and
' watches a data-ready pin through an SDP GPIO. A typical capture calls initializeDUT first, which
' checks PROD_ID and copies the record mode from the device. AquireBufData then starts a record,
' and waitForCapture waits on the pin before ReadBuffers fills the X, Y and Z arrays of the
' selected sensor, scaled by the decoded range. RecordMode and BufferWidth are shared state: the
' mode setter sends the device command and fixes how many samples ReadBuffers reads and scales.
' userCancel is cleared by the GPIO wait loops and set by CancelOp, which is how a wait in
' progress gets stopped. Alarm limits are handled as a block of four sample-rate options by six
' slots, selected through ALM_PNTR.
Option Explicit On
Imports adisApi
Imports System.Threading
Imports RegMapClasses


''' <summary>
''' Serves exactly one sensor: sensorSelected accepts only 1, and the add, remove, erase and detect
''' calls only show a message box.
''' </summary>
Public Class adis16227control
    Inherits EventArgs
    Implements iVIBEcontrol

    ''' <summary>
    ''' The references passed in are stored as they are, so the register map, command table and bus
    ''' interface are shared with the caller rather than owned by this object.
    ''' </summary>
    Public Sub New(ByVal Reg As RegMapClasses.RegMapCollection,
                   ByRef dutCom As IDutInterface,
                   ByRef cmdCollection As RegMapClasses.CommandCollection,
                   ByRef BFspi As AdisApi.iSensorSpi,
                   ByRef SDP As AdisApi.AdisBase)
        Try

            Dut = dutCom
            Me.Reg = Reg
            Me.cmdCollection = cmdCollection
            Me.BFspi = BFspi
            dConSdp = SDP

            ' Fills only indices 1 to 3 of the four-element AlarmStatus array; index 0 stays
            ' Nothing.
            AlarmStatus(1) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(2) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(3) = New iVIBEcontrol.AlarmStatusClass

            ' Marks sensor 1 active and selects it before Sensor(1) exists; the sensorSelected
            ' setter only validates the number, so this order causes no problem.
            SensorsOnNetwork.setActive(1)
            sensorSelected = 1
            ' _sensor has indices 0 and 1, and every data method reads and writes entry 1 through
            ' sensorSelected.
            Sensor(1) = New iVIBEcontrol.SensorClass


        Catch ex As Exception
            ' Any failure here is only shown to the user, so construction still returns an object
            ' whose fields may be partly set.
            MsgBox(ex.Message & vbNewLine & "16227control.vb")
        End Try
    End Sub

#Region "class variables"

    Protected Dut As IDutInterface
    Protected Reg As New RegMapCollection
    ''' <summary>
    ''' UpdateFlash uses flashReg, flashWord and flashDelay, so a derived class can change the flash
    ''' command and its wait without overriding the method.
    ''' </summary>
    Protected flashReg As String = "COMMAND"
    Protected flashWord As UInt32 = &H8
    Protected flashDelay As Integer = 1200
    Protected cmdCollection As New CommandCollection
    ''' <summary>
    ''' Assigning Nothing to an enum gives its zero value.
    ''' </summary>
    Protected _recordMode As iVIBEcontrol.CapMode = Nothing
    Protected _alarms As New AlarmsClass
    Protected _pollingStop As Boolean = False
    Protected _recinfo As New iVIBEcontrol.RecInfoClass
#End Region


#Region "properties"

    Public Sub RealTimeStop() Implements iVIBEcontrol.RealTimeStop

    End Sub



    Public Property AutoModeOne As Boolean Implements iVIBEcontrol.AutoModeOne

    Public Property userCancel As Boolean Implements iVIBEcontrol.userCancel

    Public Property upDateIntervalSec As Double Implements iVIBEcontrol.upDateIntervalSec

    ''' <summary>
    ''' Always returns 1, whatever upDateIntervalSec holds.
    ''' </summary>
    Public Function UpdateIntervalRead() As Double Implements iVIBEcontrol.UpdateIntervalRead
        Return 1
    End Function

    Public Property statusCode As Integer = 0 Implements iVIBEcontrol.statusCode


    Public Property axisSelected As iVIBEcontrol.axis = Nothing Implements iVIBEcontrol.axisSelected


    Private _sensor(1) As iVIBEcontrol.SensorClass
    Public Property Sensor() As iVIBEcontrol.SensorClass() Implements iVIBEcontrol.Sensor
        Get
            Return _sensor
        End Get
        Set(value As iVIBEcontrol.SensorClass())
            _sensor = value
        End Set
    End Property


    Private _SDP As AdisApi.AdisBase
    Public Property dConSdp As AdisApi.AdisBase Implements iVIBEcontrol.dConSdp
        Get
            Return _SDP
        End Get
        Set(value As AdisApi.AdisBase)
            _SDP = value
        End Set
    End Property
    ''' <summary>
    ''' must be run before
    ''' periodic modes start
    ''' </summary>
    ''' <param name="upDateSec"></param>
    ''' <remarks></remarks>
    Public Sub PeriodicModeSet(upDateSec As Integer) Implements iVIBEcontrol.PeriodicModeSet

    End Sub


    ''' <summary>
    ''' trigger real time data capture
    ''' </summary>
    ''' <remarks>
    ''' 
    ''' the diagnostic status 
    ''' and buffer data 
    ''' will over write the real time data
    ''' leaving only one sample of real time data
    ''' 
    ''' If this method is used to periodically read,
    ''' the diagnostic (alarm)status, 
    ''' the frequncy and duration of the
    ''' samples must be limited.
    ''' 
    ''' The sence of a periodic mode is to
    ''' allow the user to do other events
    ''' and return to the program
    ''' asychronously at set intervals
    ''' at the desired repeat frequency.
    ''' 
    ''' For example do other dut work
    ''' for ninetnine out  of 100 ms
    ''' pooling the period mode
    ''' for one ms every 100 ms.
    ''' 
    ''' Therefore the period mode
    ''' must not over run a 10 ms sample 
    ''' repeat rate. 
    ''' 
    ''' This may require a faster
    ''' spi clock rate.
    ''' 
    ''' </remarks>
    Public Sub Trigger() Implements iVIBEcontrol.Trigger

    End Sub

    ''' <summary>
    ''' Always returns False, because this device has no network capture.
    ''' </summary>
    Public Function waitForNetCapture() As Boolean Implements iVIBEcontrol.waitForNetCapture
        Dim msg As String =
             "ERROR:   16227 Control module" & vbNewLine
        msg &=
            "16227 cannot WaitForNetCapture."
        Return False
    End Function
    ''' <summary>
    ''' Waits on the pin and then rewinds BUF_PNTR to 0, so the 116 samples are read from the start
    ''' of the buffer of whichever axis is selected.
    ''' </summary>
    Public Function waitForRealTimeData() As Boolean Implements iVIBEcontrol.waitForRealTimeData
        Dim waitForRealDataReady As Boolean = True
        waitForRealDataReady = waitForGPIO()
        Dut.WriteUnsigned(Reg("BUF_PNTR"), &H0)
        If axisSelected = iVIBEcontrol.axis.x Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("X_BUF"), 116)
        ElseIf axisSelected = iVIBEcontrol.axis.y Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("Y_BUF"), 116)
        ElseIf axisSelected = iVIBEcontrol.axis.z Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("Z_BUF"), 116)
        End If
        ' The return value is the pin result only; the buffer read runs even when the wait ended
        ' through userCancel.
        Return waitForRealDataReady
    End Function
    Public Function waitForRealTimeDataREADYPIN() As Boolean Implements iVIBEcontrol.waitForRealTimeDataREADYPIN
        Return waitForRealTimeData()
    End Function
    Private _sensorSelected As Integer = 1
    Public Property sensorSelected As Integer Implements iVIBEcontrol.sensorSelected
        Get
            Return _sensorSelected
        End Get
        Set(value As Integer)

            ' A value other than 1 is reported and dropped, so the previous selection is kept.
            If value = 1 Then
                _sensorSelected = value
            Else
                Dim msg As String = "ERROR:   16227 Control module" & vbNewLine
                msg &= "16227 cannot select sensor ( " & value.ToString & " )"
                MsgBox(msg, MsgBoxStyle.Exclamation)
            End If

        End Set
    End Property
    Public Property SensorsOnNetwork As iVIBEcontrol.SensorOnNetworkClass = New iVIBEcontrol.SensorOnNetworkClass Implements iVIBEcontrol.SensorsOnNetwork
    Public Property BFspi As AdisApi.iSensorSpi Implements iVIBEcontrol.BFspi
    Public Property Alarms As AlarmsClass Implements iVIBEcontrol.Alarms
        Get
            Return _alarms
        End Get
        Set(value As AlarmsClass)
            _alarms = value
        End Set
    End Property

#End Region

#Region "Alarm Methods"

    Public AlarmStatus(3) As iVIBEcontrol.AlarmStatusClass

    Public Property recInfo As iVIBEcontrol.RecInfoClass Implements iVIBEcontrol.recInfo
        Get
            Return _recinfo
        End Get
        Set(value As iVIBEcontrol.RecInfoClass)
            _recinfo = value
        End Set
    End Property

    ''' <summary>
    ''' Returns three entries in the fixed order X, Y, Z.
    ''' </summary>
    Public Function AlarmStatusRead() As List(Of UInt32) Implements iVIBEcontrol.AlarmStatusRead
        Dim status As New List(Of UInt32)
        Dim statusx, statusy, statusz As UInt32
        statusx = Dut.ReadUnsigned(Reg("ALM_X_STAT"))
        statusy = Dut.ReadUnsigned(Reg("ALM_Y_STAT"))
        statusz = Dut.ReadUnsigned(Reg("ALM_Z_STAT"))
        status.Add(statusx)
        status.Add(statusy)
        status.Add(statusz)
        Return status
    End Function

    ''' <summary>
    ''' Each preset entry is replaced by the array that AlarmsReadSRO returns, so the result holds
    ''' one block for each sample-rate option 0 to 3.
    ''' </summary>
    Public Overridable Function AlarmsReadAll() As AlarmsClass.LsbValuesArray() Implements iVIBEcontrol.AlarmsReadAll
        Dim SROpt As Integer
        Dim Alarmblock(3) As AlarmsClass.LsbValuesArray
        Alarmblock(0) = New AlarmsClass.LsbValuesArray
        Alarmblock(1) = New AlarmsClass.LsbValuesArray
        Alarmblock(2) = New AlarmsClass.LsbValuesArray
        Alarmblock(3) = New AlarmsClass.LsbValuesArray
        For SROpt = 0 To 3
            Alarmblock(SROpt) = Me.AlarmsReadSRO(SROpt)
        Next
        Return Alarmblock
    End Function


    ''' <summary>
    ''' Reads the six alarm slots of one sample-rate option into indices 1 to 6 of each array in the
    ''' block; index 0 is never filled.
    ''' </summary>
    Public Function AlarmsReadSRO(ByVal SROpt As Integer) As AlarmsClass.LsbValuesArray Implements iVIBEcontrol.AlarmsReadSRO
        Dim pointer As UInt32 = 0
        Dim slot As UInt32
        Dim SR As UInt32
        Dim regvalue As UInt32
        Dim Alarmblock As New AlarmsClass.LsbValuesArray
        SR = 0
        regvalue = 0
        slot = 1

        While (slot <= 6)

            ' The option goes in the upper byte and the slot in the low bits. For example, option
            ' 2 and slot 3 give 512 Or 3 = &H203.
            SR = SROpt * 256 '**bring shifted selector out separate
            pointer = SR Or slot         '*or w/ reg info selecting register type

            Dut.WriteUnsigned(Reg("ALM_PNTR"), pointer)
            ' The &H4000 command is sent after each pointer write and before the ALM reads of that
            ' slot, so every slot gets its own pointer, command and read sequence.
            Dut.WriteUnsigned(Reg("COMMAND"), &H4000)

            regvalue = Dut.ReadUnsigned(Reg("ALM_F_LOW"))
            Alarmblock.frequencyLow(slot) = regvalue
            Alarmblock.frequencyHigh(slot) = Dut.ReadUnsigned(Reg("ALM_F_HIGH"))
            Alarmblock.X1(slot) = Dut.ReadUnsigned(Reg("ALM_X_MAG1"))
            Alarmblock.X2(slot) = Dut.ReadUnsigned(Reg("ALM_X_MAG2"))
            Alarmblock.Y1(slot) = Dut.ReadUnsigned(Reg("ALM_Y_MAG1"))
            Alarmblock.Y2(slot) = Dut.ReadUnsigned(Reg("ALM_Y_MAG2"))
            Alarmblock.Z1(slot) = Dut.ReadUnsigned(Reg("ALM_Z_MAG1"))
            Alarmblock.Z2(slot) = Dut.ReadUnsigned(Reg("ALM_Z_MAG2"))
            slot = slot + 1

        End While

        Return Alarmblock
    End Function
    ''' <summary>
    ''' aLsbs needs entries 0 to 3, and each array in them must reach index 6, or the loop throws
    ''' part way through after some slots are already written.
    ''' </summary>
    Public Overridable Sub AlarmsWrite(aLsbs() As AlarmsClass.LsbValuesArray) Implements iVIBEcontrol.AlarmsWrite
        Dim pointer As UInt32 = 0
        Dim slot As Integer
        Dim SR As UInt32 = 0
        ' COMMAND &H200 and a 220 ms pause always come before the first pointer write.
        Dut.WriteUnsigned(Reg("COMMAND"), &H200)
        Thread.Sleep(220)

        ' The loop writes 24 slots and waits 20 ms after each one, so a full write takes at least
        ' 480 ms on top of the first 220 ms.
        For SROpt As Integer = 0 To 3
            slot = 1
            While (slot <= 6)
                SR = SROpt * 256
                pointer = SR Or slot
                Dut.WriteUnsigned(Reg("ALM_PNTR"), pointer)
                Dut.WriteUnsigned(Reg("ALM_F_LOW"), aLsbs(SROpt).frequencyLow(slot))
                Dut.WriteUnsigned(Reg("ALM_F_HIGH"), aLsbs(SROpt).frequencyHigh(slot))
                Dut.WriteUnsigned(Reg("ALM_X_MAG1"), aLsbs(SROpt).X1(slot))
                Dut.WriteUnsigned(Reg("ALM_X_MAG2"), aLsbs(SROpt).X2(slot))
                Dut.WriteUnsigned(Reg("ALM_Y_MAG1"), aLsbs(SROpt).Y1(slot))
                Dut.WriteUnsigned(Reg("ALM_Y_MAG2"), aLsbs(SROpt).Y2(slot))
                Dut.WriteUnsigned(Reg("ALM_Z_MAG1"), aLsbs(SROpt).Z1(slot))
                Dut.WriteUnsigned(Reg("ALM_Z_MAG2"), aLsbs(SROpt).Z2(slot))
                ' &H1000 is sent after all eight values of a slot are written, once for each
                ' pointer.
                Dut.WriteUnsigned(Reg("COMMAND"), &H1000)
                Thread.Sleep(20)
                slot = slot + 1
            End While
        Next
    End Sub

#End Region

#Region " Record Control "

    ''' <summary>
    ''' REC_INFO and FFT_AVG are read back to back and passed to RecInfo_Decode.
    ''' </summary>
    Public Sub RecInfo_Read() Implements iVIBEcontrol.RecInfo_Read
        Dim info As UInt32 = Dut.ReadUnsigned(Reg("REC_INFO"))
        Dim info2 As UInt32 = Dut.ReadUnsigned(Reg("FFT_AVG"))
        RecInfo_Decode(info, info2)
    End Sub
    ''' <summary>
    ''' Bits 14 and 15 of Info1 pick the sample-rate option and Fmax, and bits 10 and 11 pick the
    ''' range in g. For example, Info1 = &amp;H4800 gives (&amp;H4800 And &amp;HC000) / 16384 = 1,
    ''' so the option is 1 and Fmax is 6262, and (&amp;H4800 And &amp;HC00) / 1024 = 2, so RangeG is
    ''' 20.
    ''' </summary>
    Public Sub RecInfo_Decode(Info1 As UInt32, Info2 As UInt32) Implements iVIBEcontrol.RecInfo_Decode
        Dim mask As Double = 2 ^ 14 + 2 ^ 15
        Dim fmax16227Index1, fmaxDecode As Single
        Dim range16227Index1, rangeDecode As Double

        ' Dividing by 2^14 after masking shifts the two-bit field down to a value from 0 to 3, so
        ' every case below is covered.
        fmax16227Index1 = (Info1 And mask) / 2 ^ 14


        fmaxDecode = fmax16227Index1
        Select Case fmaxDecode
            Case 0
                recInfo.sampleRateOpt = 0
                recInfo.Fmax = 26000
            Case 1
                recInfo.sampleRateOpt = 1
                recInfo.Fmax = 6262
            Case 2
                recInfo.sampleRateOpt = 2
                recInfo.Fmax = 783
            Case 3
                recInfo.sampleRateOpt = 3
                recInfo.Fmax = 98
        End Select

        mask = 2 ^ 10 + 2 ^ 11
        range16227Index1 = (Info1 And mask) / 2 ^ 10

        rangeDecode = range16227Index1
        Select Case rangeDecode
            Case 0
                recInfo.RangeG = 1
            Case 1
                recInfo.RangeG = 5
            Case 2
                recInfo.RangeG = 20
            Case 3
                recInfo.RangeG = 70
        End Select

    End Sub
    ''' <summary>
    ''' Maps the codes 0 to 3 to 1, 5, 20 and 70 g, and falls back to 1 for any other value.
    ''' </summary>
    Private Function decodeCTRL2range(rcc As Double) As Integer
        Select Case rcc
            Case 0
                Return 1
            Case 1
                Return 5
            Case 2
                Return 20
            Case 3
                Return 70
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' The scaling and the sample count are whatever ReadScaledValue applies to the given registers
    ''' and nSamples.
    ''' </summary>
    Public Overridable Function readSelectedAxis(reglist As IEnumerable(Of RegMapClasses.RegClass), nSamples As UInt32) As Double() Implements iVIBEcontrol.readSelectedAxis
        Dim Data(-1) As Double
        Data = Dut.ReadScaledValue(reglist, nSamples)
        Return Data
    End Function

    ''' <summary>
    ''' Assigning RecordMode here goes through its setter, so reading the mode also resends the
    ''' matching command and resets BufferWidth.
    ''' </summary>
    Public Sub RecordControl_Read() Implements iVIBEcontrol.RecordControl_Read
        Dim modeword As UInt32 = Dut.ReadUnsigned(Reg("REC_CTRL"))
        Select Case (modeword And 3)
            Case 0
                RecordMode = iVIBEcontrol.CapMode.manualFFT
            Case 1
                RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
            Case 2
                RecordMode = iVIBEcontrol.CapMode.manualTimeDomain
            ' A mode field of 3 leaves RecordMode unchanged.
            Case 3
        End Select
    End Sub

    Public Property RecordMode As iVIBEcontrol.CapMode Implements iVIBEcontrol.RecordMode
        Get
            Return _recordMode
        End Get
        Set(value As iVIBEcontrol.CapMode)
            ' The value is stored before the command is sent, so RecordMode changes even if
            ' writeCommand fails and only shows a message.
            _recordMode = value
            Select Case value
                ' Real-time mode only warns and sets the width to 1; it sends no command. Modes
                ' not listed here are only stored.
                Case iVIBEcontrol.CapMode.realTimeDomain
                    MsgBox("ADIS16227 does not support real time mode.")
                    ' ReadBuffers scales this many samples per axis, so each width must match the
                    ' buffer length that the mode produces.
                    BufferWidth = 1
                Case iVIBEcontrol.CapMode.manualFFT
                    BufferWidth = 256
                    writeCommand("Record Mode Manual FFT")
                Case iVIBEcontrol.CapMode.AutomaticFFT
                    BufferWidth = 256
                    writeCommand("Record Mode Automatic FFT")
                Case iVIBEcontrol.CapMode.manualTimeDomain
                    BufferWidth = 512
                    writeCommand("Record Mode Manual Time")
            End Select
        End Set
    End Property
    Public Property BufferWidth As Integer Implements iVIBEcontrol.BufferWidth
        Get
            Return _bufferWidth
        End Get
        Set(value As Integer)
            _bufferWidth = value
        End Set
    End Property
    ''' <summary>
    ''' Sends the byte &amp;HE8 to address &amp;HE8, the same write that CancelOp repeats while it
    ''' waits for STATUS bit 7 to clear.
    ''' </summary>
    Public Overridable Sub writeEscape() Implements iVIBEcontrol.writeEscape
        Dut.WriteRegByte(&HE8, &HE8)
    End Sub


    ''' <summary>
    ''' Sends the real-time command and then reads 116 samples of the selected axis without waiting
    ''' on the pin.
    ''' </summary>
    Public Sub RealTimeSamplingInitialize() Implements iVIBEcontrol.RealTimeSamplingInitialize
        writeCommand("Record Mode Real Time")
        If axisSelected = iVIBEcontrol.axis.x Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("X_BUF"), 116)
        ElseIf axisSelected = iVIBEcontrol.axis.y Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("Y_BUF"), 116)
        ElseIf axisSelected = iVIBEcontrol.axis.z Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("Z_BUF"), 116)
        End If
    End Sub
    ''' <summary>
    ''' Setting userCancel first makes any waitForGPIO or waitForGPIO2Levels loop running on another
    ''' thread stop.
    ''' </summary>
    Public Function CancelOp() As Boolean Implements iVIBEcontrol.CancelOp
        Dim cyclecount As Integer
        Dim ops_complete As Integer
        userCancel = True
        If RecordMode = iVIBEcontrol.CapMode.manualFFT Or RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Or RecordMode = iVIBEcontrol.CapMode.manualTimeDomain Then
            Dim Status As UInt32 = 0
            cyclecount = 0
            ops_complete = 0
            ' Repeats the escape write and reads STATUS about every 1 ms until bit 7 clears, with
            ' at most 100 tries.
            Do
                Dut.WriteRegByte(&HE8, &HE8)
                Thread.Sleep(1)
                Status = Dut.ReadUnsigned(Reg("STATUS"))
                ' Masking with &H80 and dividing by 128 gives 0 or 1; for example, STATUS &H80
                ' gives 1, so the loop keeps trying.
                ops_complete = ((Status And &H80) / 128)
                cyclecount += 1
            Loop Until ops_complete = 0 Or cyclecount >= 100

            ' Automatic FFT also needs the start/stop command to end its repeating records.
            If RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
                writeCommand("Record start/stop")
            End If
        ElseIf RecordMode = iVIBEcontrol.CapMode.realTimeDomain Then
            writeCommand("Record start/stop")
        End If
        ' In modes that skip the loop, ops_complete stays 0, so the result is True.
        Return ops_complete = 0
    End Function
    ''' <summary>
    ''' Sends the start/stop command; waitForCapture then waits for the record to finish.
    ''' </summary>
    Public Overridable Sub AquireBufData() Implements iVIBEcontrol.AquireBufData
        writeCommand("Record start/stop")
    End Sub

    ''' <summary>
    ''' This backing field starts at 256, so BufferWidth is 256 until RecordMode is assigned.
    ''' </summary>
    Protected _bufferWidth As Integer = 256
    Public Sub initializeDUT(prodNumber As Integer, ByRef Spi As AdisApi.iSensorSpi) Implements iVIBEcontrol.initializeDUT

        Dim proIDvalue As UInt32 = Dut.ReadUnsigned(Reg("PROD_ID"))
        ' On a mismatch nothing is configured and no exception is raised; the only sign of failure
        ' is the message box.
        If (proIDvalue <> prodNumber) Then
            Dim msg As String = ""
            msg &= "The selected device number, " & prodNumber.ToString & ", does not match" & vbNewLine
            msg &= "the PROD_ID register value, " & proIDvalue.ToString & ", read from the device."
            msg &= vbNewLine & vbNewLine & "Cannot complete DUT initialization."
            msg &= vbNewLine & vbNewLine & "Please check your device selection."
            MsgBox(msg, MsgBoxStyle.Critical)
        Else
            ' The SPI clock and stall settings are applied only after the device identity matches.
            Spi.SclkFrequency = 1000000
            Spi.StallCycles = 50
            Dim msc_value As UInt16 = &HD 'GPIO1 (bit 0=0)active high  (bit 1=0)Disable data ready
            Dut.WriteUnsigned(Reg("DIO_CTRL"), msc_value)
            ' Syncs RecordMode and BufferWidth with the device, then marks sensor 1 active.
            Me.RecordControl_Read()
            SensorsOnNetwork.setActive(1)
        End If
    End Sub

    ''' <summary>
    ''' In automatic FFT mode, every wait after the first needs the pin to rise and then fall again.
    ''' The first wait, and every wait in other modes, only needs the pin low, and it clears
    ''' AutoModeOne afterwards.
    ''' </summary>
    Public Function waitForCapture(Optional TwoLevels As Boolean = False) As Boolean Implements iVIBEcontrol.waitForCapture
        Dim waitForDataReady As Boolean = False
        If RecordMode = iVIBEcontrol.CapMode.AutomaticFFT And Not AutoModeOne Then
            waitForDataReady = waitForGPIO2Levels()
        Else
            waitForDataReady = waitForGPIO()
            AutoModeOne = False
        End If
        ' A cancelled wait returns False and leaves the sensor arrays as they were.
        If Not waitForDataReady Then
            Return False
        End If
        ReadBuffers()
        waitForDataReady = True
        Return waitForDataReady
    End Function

    ''' <summary>
    ''' FFT buffers are read as unsigned values and time-domain buffers as two's complement; the
    ''' flags are set back to True at the end so that other readers still see signed values.
    ''' </summary>
    Public Sub ReadBuffers() Implements iVIBEcontrol.ReadBuffers
        Dim scaleFactor As Double = 1
        Dim readSign As Boolean = True
        If (RecordMode = iVIBEcontrol.CapMode.manualFFT Or RecordMode = iVIBEcontrol.CapMode.AutomaticFFT) Then
            readSign = False
        End If
        Reg("X_BUF").IsTwosComp = readSign
        Reg("Y_BUF").IsTwosComp = readSign
        Reg("Z_BUF").IsTwosComp = readSign
        Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("X_BUF"), CUInt(BufferWidth))
        Sensor(sensorSelected).dataY = Dut.ReadScaledValue(Reg("Y_BUF"), CUInt(BufferWidth))
        Sensor(sensorSelected).dataZ = Dut.ReadScaledValue(Reg("Z_BUF"), CUInt(BufferWidth))
        ' The range is read after the buffers, so the scale comes from REC_INFO as it stands at
        ' that moment.
        RecInfo_Read()
        Dim rangeRead As Integer = recInfo.RangeG
        ' A smaller range gets a larger divisor. For example, 20 g in manual FFT divides by 3.5 ×
        ' 2 = 7, so a raw 700 becomes 100. An unknown range only shows a message and keeps the
        ' divisor at 1.
        Select Case rangeRead
            Case 1
                scaleFactor = 70
            Case 5
                scaleFactor = 14
            Case 20
                scaleFactor = 3.5
            Case 70
                scaleFactor = 1
            Case Else
                MsgBox("unknown Rec_Ctrl1 code")
        End Select
        If (RecordMode = iVIBEcontrol.CapMode.manualFFT Or RecordMode = iVIBEcontrol.CapMode.AutomaticFFT) Then
            scaleFactor *= 2
        End If
        ' Each axis array needs at least BufferWidth elements, or this loop throws before the sign
        ' flags are set back.
        For i As Integer = 0 To BufferWidth - 1
            Sensor(sensorSelected).dataX(i) /= scaleFactor
            Sensor(sensorSelected).dataY(i) /= scaleFactor
            Sensor(sensorSelected).dataZ(i) /= scaleFactor
        Next
        Reg("X_BUF").IsTwosComp = True
        Reg("Y_BUF").IsTwosComp = True
        Reg("Z_BUF").IsTwosComp = True
    End Sub
    ''' <summary>
    ''' Decodes both BCD words and returns the day-month value × 10000 plus the year value. For
    ''' example, decodes of 1203 and 15 give 12030015. If either word has a nibble above 9, the
    ''' result is -1.
    ''' </summary>
    Public Function GetCalDate() As Integer Implements iVIBEcontrol.GetCalDate
        Dim DateRegs(1) As RegMapClasses.RegClass
        DateRegs(0) = Reg("DAY_MONTH")
        DateRegs(1) = Reg("YEAR")
        Dim values() As UInt32 = Dut.ReadUnsigned(DateRegs)
        Dim month As Integer = bcd2dec(values(0))
        Dim year As Integer = bcd2dec(values(1))
        If month < 0 Or year < 0 Then
            Return -1
        Else
            Return (month * 10000) + (year)
        End If
    End Function
    Public Overridable Function SampleRateGet(Optional externalFrequency As Double = 0) As Double Implements iVIBEcontrol.SampleRateGet
        'Returns the sample rate for the device in Hz.  
        'For the 227 the sample rate is 819.2 / 2 ^ sample period divider.
        'This is a fixed sample rate.
        Dim SMPLperiodvalue As Double
        Dim sR As Double
        If externalFrequency > 0.0 Then
            sR = externalFrequency
        Else
            ' The upper byte of SMPL_PRD is the exponent N. For example, N = 3 gives 819.2 / 8 =
            ' 102.4 Hz, and N = 0 gives 819.2 Hz.
            SMPLperiodvalue = (Dut.ReadUnsigned(Reg("SMPL_PRD")) And &HFF00) / 256
            sR = 819.2 / 2 ^ SMPLperiodvalue
        End If
        Return sR
    End Function
    ''' <summary>
    ''' Writes name and value lines for the status registers first, with STATUS labelled DIAG_STAT,
    ''' then one header row and one row for each sample.
    ''' </summary>
    Public Function GetDataLogText(delim As String) As List(Of String) Implements iVIBEcontrol.GetDataLogText
        Dim reading As UInt32
        Dim fData As New List(Of String)
        reading = Dut.ReadUnsigned(Reg("REC_INFO"))
        fData.Add("REC_INFO1" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("STATUS"))
        fData.Add("DIAG_STAT" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_X_STAT"))
        fData.Add("ALM_X_STAT" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_Y_STAT"))
        fData.Add("ALM_Y_STAT" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_Z_STAT"))
        fData.Add("ALM_Z_STAT" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_X_PEAK"))
        fData.Add("ALM_X_PEAK" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_Y_PEAK"))
        fData.Add("ALM_Y_PEAK" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_Z_PEAK"))
        fData.Add("ALM_Z_PEAK" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_X_FREQ"))
        fData.Add("ALM_X_FREQ" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_Y_FREQ"))
        fData.Add("ALM_Y_FREQ" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("ALM_Z_FREQ"))
        fData.Add("ALM_Z_FREQ" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("TIME_STAMP_H"))
        fData.Add("TIME_STAMP_H" & delim & reading.ToString)

        reading = Dut.ReadUnsigned(Reg("TIME_STAMP_L"))
        fData.Add("TIME_STAMP_L" & delim & reading.ToString)

        fData.Add("Sample #" & delim & "X axis" & delim & "Y axis" & delim & "Z axis")
        Dim cycleCount As Integer = 0
        Dim index As Integer = 0

        ' The row count comes from dataX, and rows are numbered from 1; dataY and dataZ must be at
        ' least as long as dataX.
        For index = 0 To Sensor(sensorSelected).dataX.Length - 1

            Dim x As Double = Sensor(sensorSelected).dataX(index)
            Dim y As Double = Sensor(sensorSelected).dataY(index)
            Dim z As Double = Sensor(sensorSelected).dataZ(index)
            cycleCount = index + 1
            fData.Add(cycleCount.ToString & delim & x.ToString & delim & y.ToString & delim & z.ToString)

        Next index

        Return fData
    End Function
    ''' <summary>
    ''' Reads REV as four BCD digits and divides by 100. For example, &amp;H0102 decodes to 102 and
    ''' returns 1.02, and any nibble above 9 gives -1.
    ''' </summary>
    Public Function GetRevision() As Double Implements iVIBEcontrol.GetRevision
        Dim RevReg As UInt32 = Dut.ReadUnsigned(Reg("REV"))
        Dim majrev As Integer = bcd2dec(RevReg)
        If majrev < 0 Then
            Return -1
        Else
            Return majrev / 100
        End If
    End Function
    Public Overridable Function ProductNumberGet() As Integer Implements iVIBEcontrol.ProductNumberGet
        Dim numregister As UInt32 = Dut.ReadUnsigned(Reg("PROD_ID"))
        Dim prodnum As Integer = numregister
        Return prodnum
    End Function
    ''' <summary>
    ''' Writes flashWord to the register named flashReg and then blocks for flashDelay ms, 1200 by
    ''' default.
    ''' </summary>
    Public Sub UpdateFlash() Implements iVIBEcontrol.UpdateFlash
        Dut.WriteUnsigned(Reg(flashReg), flashWord)
        Thread.Sleep(flashDelay)
    End Sub
    Public Function ReadEndurance() As UInt32 Implements iVIBEcontrol.ReadEndurance
        Dim enduranceReg(1) As RegMapClasses.RegClass
        enduranceReg(0) = Reg("ENDURANCE_UPR")
        enduranceReg(1) = Reg("ENDURANCE_LWR")
        Dim enduranceValues() As UInt32 = Dut.ReadUnsigned(enduranceReg)
        ' The upper word is shifted into the high 16 bits. For example, upper 1 and lower 5 give
        ' 65541.
        Return ((enduranceValues(0) << 16) Or enduranceValues(1))
    End Function

    ''' <summary>
    ''' dio is limited to 1 or 2. Only the low three bits of MSC_CTRL are rewritten: bit 2 enables,
    ''' bit 1 sets polarity, and bit 0 is dio - 1, so dio 2 with both options on sets these bits to
    ''' 7.
    ''' </summary>
    Public Overridable Sub SetupDataReady(ByVal dio As Integer, ByVal Enable As Boolean, ByVal Polarity As Boolean) Implements iVIBEcontrol.SetupDataReady
        Dim msc_value As UInt32
        If (dio < 1) Or (dio > 2) Then
            Throw (New System.ArgumentException("DIO must be in the range 1 to 2."))
        End If
        msc_value = Dut.ReadUnsigned(Reg("MSC_CTRL")) And &HFFF8
        If Enable = True Then
            msc_value = msc_value Or &H4
        End If
        If Polarity = True Then
            msc_value = msc_value Or &H2
        End If
        msc_value = msc_value Or (dio - 1)
        Dut.WriteUnsigned(Reg("MSC_CTRL"), msc_value)
    End Sub
    Public Overridable Sub EnableExternalTrigger(ByVal enable As Boolean) Implements iVIBEcontrol.EnableExternalTrigger

    End Sub
    ''' <summary>
    ''' Writes &amp;H80 to COMMAND and returns at once, with no wait.
    ''' </summary>
    Public Sub ResetDut() Implements iVIBEcontrol.ResetDut
        Dut.WriteUnsigned(Reg("COMMAND"), &H80)
    End Sub
    ''' <summary>
    ''' Looks up the command by key and then its register by the command's RegLabel. Any failure
    ''' along the way is shown and swallowed, so callers carry on as if the write had been made.
    ''' </summary>
    Public Overridable Sub writeCommand(ByVal cmdKey As String) Implements iVIBEcontrol.writeCommand
        Dim cmd As CommandClass = Nothing
        Try
            cmd = cmdCollection(cmdKey)
            Dim reg As RegClass = Me.Reg(cmd.RegLabel)
            Dut.WriteCommand(reg, cmd)
        Catch ex As Exception
            Dim msg As String = vbNewLine & "writeCommand (" & cmdKey & ") was not executed."
            MsgBox(ex.Message & msg, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Polls STATUS until bit 7 is set, the reverse of the condition CancelOp waits for, and gives
    ''' up after 5 s of wall-clock time with a message.
    ''' </summary>
    Public Function waitForDR() As Boolean Implements iVIBEcontrol.waitForDR
        Dim cyclecount As Integer = 0
        Dim Status As UInt32
        Dim elapsedTime As TimeSpan
        ' Gives STATUS bit 7 up to 5 seconds to set. The return is False when it did not set.
        Dim startTime As TimeSpan = Now.TimeOfDay
        Dim expireTime As New TimeSpan(0, 0, 5)
        Dim datastat As Boolean = True 'Only loop if True
        Do Until elapsedTime >= expireTime Or Not datastat
            Status = Dut.ReadUnsigned(Reg("STATUS"))
            If ((Status And &H80) / 128) = 1 Then datastat = False
            elapsedTime = Now.TimeOfDay - startTime
            cyclecount = cyclecount + 1
        Loop
        If datastat Then
            MsgBox("polling Timed Out")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Creates a fresh GPIO handle on connector SC_1 for each call and reads its bit 2 as an input.
    ''' Low means ready.
    ''' </summary>
    Public Function waitForGPIO() As Boolean Implements iVIBEcontrol.waitForGPIO
        Dim waitForDataReady As Boolean = True
        Dim allConnector As sdpApi1.SdpConnector = sdpApi1.SdpConnector.SC_1
        Dim gpio As sdpApi1.Gpio = dConSdp().NewGpio(allConnector)
        gpio.configOutput(2)  'default to GPIO1 low=ready
        Dim dataReadyGPIO As New gpioBit(gpio, 2)
        dataReadyGPIO.configInput()
        Dim cyclecount As Integer = 0
        waitForDataReady = True
        ' userCancel is cleared on entry, so a cancel only counts if it arrives while the loop
        ' runs, for example from CancelOp on another thread.
        userCancel = False
        ' The loop has no time limit; it ends only when the pin reads low or userCancel is set.
        Do
            waitForDataReady = dataReadyGPIO.Read()
            cyclecount = cyclecount + 1
        Loop Until waitForDataReady = False Or userCancel
        ' Inverts the last pin level, so the result is True when the pin was low and False when a
        ' cancel ended the wait with the pin still high.
        waitForDataReady = (Not waitForDataReady)
        Return waitForDataReady
    End Function

    ''' <summary>
    ''' Waits for the pin to go high and then low again, so a low level left over from an earlier
    ''' record is not taken as a new one.
    ''' </summary>
    Public Function waitForGPIO2Levels() As Boolean
        Dim waitForDataReady As Boolean = True
        Dim allConnector As sdpApi1.SdpConnector = sdpApi1.SdpConnector.SC_1
        Dim gpio As sdpApi1.Gpio = dConSdp().NewGpio(allConnector)
        gpio.configOutput(2)  'default to GPIO1 low=ready
        Dim dataReadyGPIO As New gpioBit(gpio, 2)
        dataReadyGPIO.configInput()

        Dim cyclecount As Integer = 0
        waitForDataReady = True
        userCancel = False
        Do
            waitForDataReady = dataReadyGPIO.Read()
            cyclecount = cyclecount + 1
        Loop Until waitForDataReady Or userCancel
        ' The second phase is skipped if the first phase ended through a cancel.
        Do While waitForDataReady And (Not userCancel)
            waitForDataReady = dataReadyGPIO.Read()
            cyclecount = cyclecount + 1
        Loop
        waitForDataReady = (Not waitForDataReady)
        ' A cancel always gives False, even if the pin happened to read low at the same moment.
        If userCancel Then waitForDataReady = False
        Return waitForDataReady
    End Function

    Public Overridable Sub configGPIOdataReady() Implements iVIBEcontrol.configGPIOdataReady

    End Sub

    ''' <summary>
    ''' Shows a message only; no sensor state changes.
    ''' </summary>
    Public Sub SensorAdd(sNum As Integer) Implements iVIBEcontrol.SensorAdd
        MsgBox("adis16228 cannot add sensors", MsgBoxStyle.Critical)

    End Sub

    Public Sub SensorRemovePreserveID(sNum As Integer) Implements iVIBEcontrol.SensorRemovePreserveID
        MsgBox("adis16228 cannot remove sensors", MsgBoxStyle.Critical)

    End Sub

    Public Sub SensorEraseNetID(sNum As Integer) Implements iVIBEcontrol.SensorEraseNetID
        MsgBox("adis16228 cannot release sensors", MsgBoxStyle.Critical)
    End Sub

    Public Sub SensorDetectAll() Implements iVIBEcontrol.SensorDetectAll
        MsgBox("adis16228 cannot detect all sensors", MsgBoxStyle.Critical)

    End Sub

#Region "Utility Functions"
    ''' <summary>
    ''' Walks the four low nibbles, lowest first. For example, &amp;H1234 gives 4 + 30 + 200 + 1000
    ''' = 1234. Bits above the fourth nibble are ignored, and any nibble above 9 returns -1.
    ''' </summary>
    Public Function bcd2dec(word As UInt32) As Integer Implements iVIBEcontrol.bcd2dec
        Dim x As Integer
        Dim ans As Integer = 0
        Dim val As UInt32 = 0
        Do
            x = (word And &HF)
            If x > 9 Then Return -1
            ans += x * (10 ^ val)
            word >>= 4
            val += 1
        Loop Until val > 3
        Return ans
    End Function
    ''' <summary>
    ''' Only accepts values from 0 to 9999. Each decimal digit, lowest first, is placed in its own
    ''' nibble, so 1234 becomes &amp;H1234.
    ''' </summary>
    Public Function dec2bcd(dec As Integer) As UInt16 Implements iVIBEcontrol.dec2bcd
        Dim x As UShort
        Dim ans As UShort
        ans = 0
        If (dec < 0) Or (dec > 9999) Then
            Throw (New System.ArgumentException("Value passed to dec2bcd out of range. Valid range is 0<=dec<=9999"))
        End If
        For i As Integer = 0 To 3
            x = (dec Mod 10)
            ' (i × 4) And &HF gives the shifts 0, 4, 8 and 12 unchanged for i from 0 to 3.
            ans = ans Or (x << ((i * 4) And &HF))
            dec \= 10
        Next
        Return ans
    End Function
    ''' <summary>
    ''' Blocks the calling thread for the given number of milliseconds.
    ''' </summary>
    Protected Sub Delay(ByVal ms As Integer)
        Thread.Sleep(ms)
    End Sub
#End Region

#End Region

End Class
