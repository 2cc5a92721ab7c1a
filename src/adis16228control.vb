' Drives one vibration sensor through the iVIBEcontrol interface, reading and writing its
' registers through Dut (looked up by name in Reg) and watching a data-ready line on GPIO bit 2 of
' the SDP J10 connector. A capture follows a fixed order: setting RecordMode sends the mode
' command and sets BufferWidth, AquireBufData starts a record, waitForCapture waits on the GPIO
' line and then calls ReadBuffers, and GetDataLogText turns the stored samples into text.
' ReadBuffers relies on RecInfo_Read to refresh recInfo.RangeG before it scales samples. Alarm
' limits travel through a pointer register, with AlarmsReadSRO and AlarmsWrite sharing the same
' pointer layout. Only sensor index 1 is ever used; calls for more sensors only show a message
' box.
Option Strict Off
Option Explicit On
Imports sdpApi1
Imports AdisApi
Imports RegMapClasses

Public Class adis16228control
    Inherits EventArgs
    Implements iVIBEcontrol
    ''' <summary>
    ''' Register access path for every read and write in the class; set once in the constructor.
    ''' </summary>
    Protected Dut As IDutInterface
    ''' <summary>
    ''' Register map looked up by label; every register name used below must exist in it, or the
    ''' lookup fails at run time.
    ''' </summary>
    Protected Reg As New RegMapCollection
    ''' <summary>
    ''' flashReg, flashWord and flashDelay together define what UpdateFlash writes and how long it
    ''' then waits.
    ''' </summary>
    Protected flashReg As String = "COMMAND"
    Protected flashWord As UInt32 = 8
    Protected flashDelay As Integer = 1200
    Protected cmdCollection As New CommandCollection

    ''' <summary>
    ''' Backing store for RecordMode; ReadBuffers, CancelOp, waitForCapture and GetDataLogText all
    ''' branch on it.
    ''' </summary>
    Protected _recordMode As iVIBEcontrol.CapMode = Nothing
    Protected _alarms As New AlarmsClass

    Protected _pollingStop As Boolean = False
    Protected _recinfo As New iVIBEcontrol.RecInfoClass

    ''' <summary>
    ''' Four slots, but the constructor fills only indexes 1 to 3, so index 0 stays Nothing.
    ''' </summary>
    Public AlarmStatus(3) As iVIBEcontrol.AlarmStatusClass
    ''' <summary>
    ''' gpioPort and ioPin are set up in the constructor; waitForGPIO polls ioPin, so a failed
    ''' constructor leaves them Nothing.
    ''' </summary>
    Private gpioPort As Gpio
    Private ioPin As gpioBit

    Private _userCancel As Boolean
    Private _upDateIntervalSec As Double
    Private _statusCode As Integer = 0
    Private _axisSelected As iVIBEcontrol.axis = 0
    ''' <summary>
    ''' Two slots with only index 1 used, matching the rule that sensorSelected can only be 1.
    ''' </summary>
    Private _sensor(1) As iVIBEcontrol.SensorClass
    Private _SDP As AdisApi.AdisBase
    Private _AutoModeOne As Boolean
    Private _sensorSelected As Integer = 1
    Private _SensorsOnNetwork As New iVIBEcontrol.SensorOnNetworkClass

    Private _BFspi As iSensorSpi
    ''' <summary>
    ''' Sample count per axis that ReadBuffers reads and GetDataLogText walks in real-time mode; the
    ''' RecordMode setter overwrites it.
    ''' </summary>
    Protected _bufferWidth As Integer = 256
    ''' <summary>
    ''' Stores the shared register map, command table, SPI port and SDP handle, then prepares sensor
    ''' slot 1 and the GPIO input. Any exception is shown in a message box rather than thrown, so
    ''' the object can be left partly set up.
    ''' </summary>
    Sub New(ByVal Reg As RegMapCollection, _
            ByRef dutCom As IDutInterface, _
            ByRef cmdCollection As CommandCollection, _
            ByRef BFspi As iSensorSpi, _
            ByRef SDP As AdisBase)
        Try
            Dut = dutCom
            Me.Reg = Reg
            Me.cmdCollection = cmdCollection
            Me.BFspi = BFspi
            Me.dConSdp = SDP

            ' AlarmStatus is indexed 1 to 3 here; callers that use index 0 get Nothing.
            AlarmStatus(1) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(2) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(3) = New iVIBEcontrol.AlarmStatusClass

            ' Sensor 1 is marked active and selected before Sensor(1) is created, which every data
            ' method later indexes through sensorSelected.
            Me.SensorsOnNetwork.setActive(1)
            Me.sensorSelected = 1
            Sensor(1) = New iVIBEcontrol.SensorClass
            Dim stat As Boolean
            Dim readyPort As PortType = BFspi.ReadyPin.Port
            ' Bit 2 of the J10 GPIO port is made an input and wrapped in ioPin, the pin that
            ' waitForGPIO polls.
            gpioPort = SDP.NewGpio(SdpConnector.J10Gpio)
            gpioPort.configInput(2)

            ioPin = New gpioBit(gpioPort, 2)
            ioPin.configInput()
            stat = ioPin.Read

        Catch ex As Exception
            ' The constructor reports failure only by this message; the caller still receives the
            ' object.
            MsgBox(ex.Message + vbCrLf + "16228control.vb")
        End Try

    End Sub

    Property userCancel() As Boolean Implements iVIBEcontrol.userCancel
        Get
            userCancel = _userCancel
        End Get
        Set(ByVal Value As Boolean)
            _userCancel = Value
        End Set
    End Property

    Property upDateIntervalSec() As Double Implements iVIBEcontrol.upDateIntervalSec
        Get
            upDateIntervalSec = _upDateIntervalSec
        End Get

        Set(ByVal Value As Double)
            _upDateIntervalSec = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the constant 1; nothing is read from the device.
    ''' </summary>
    Function UpdateIntervalRead() As Double Implements iVIBEcontrol.UpdateIntervalRead
        Dim dummy As Double = 1
        Return dummy
    End Function

    Property statusCode() As Integer Implements iVIBEcontrol.statusCode
        Get
            statusCode = _statusCode
        End Get
        Set(ByVal Value As Integer)
            _statusCode = Value
        End Set
    End Property
    Property axisSelected() As iVIBEcontrol.axis Implements iVIBEcontrol.axisSelected
        Get
            axisSelected = _axisSelected
        End Get
        Set(ByVal Value As iVIBEcontrol.axis)
            _axisSelected = Value
        End Set
    End Property
    Property Sensor() As iVIBEcontrol.SensorClass() Implements iVIBEcontrol.Sensor
        Get
            Sensor = _sensor
        End Get
        Set(ByVal Value As iVIBEcontrol.SensorClass())
            _sensor = Value
        End Set
    End Property
    Property dConSdp() As AdisBase Implements iVIBEcontrol.dConSdp
        Get
            dConSdp = _SDP
        End Get
        Set(ByVal Value As AdisBase)
            _SDP = Value
        End Set
    End Property
    Property AutoModeOne() As Boolean Implements iVIBEcontrol.AutoModeOne
        Get
            AutoModeOne = _AutoModeOne
        End Get
        Set(ByVal Value As Boolean)
            _AutoModeOne = Value
        End Set
    End Property
    Sub PeriodicModeSet(ByVal upDateSec As Integer) Implements iVIBEcontrol.PeriodicModeSet
        ' allowable output-data rates: 13 bits per read, 0.1, .05, .025, .0125, .00625 s per point
    End Sub
    Sub Trigger() Implements iVIBEcontrol.Trigger
        ' manual time mode requires a trigger pulse from the SDP
    End Sub
    ''' <summary>
    ''' Network capture is not available for this part, so the result is always False.
    ''' </summary>
    Function waitForNetCapture() As Boolean Implements iVIBEcontrol.waitForNetCapture
        Dim tmp As String = "ERROR:   16228 Control module" + vbCrLf
        tmp = tmp + "16228 cannot WaitForNetCapture."

        Return False
    End Function
    ''' <summary>
    ''' Collects 256 samples from the selected axis, one read per falling data-ready level on ioPin.
    ''' The block goes into that axis's array of the selected sensor, and True is returned in every
    ''' case.
    ''' </summary>
    Function waitForRealTimeData() As Boolean Implements iVIBEcontrol.waitForRealTimeData
        Dim retval As Boolean = False
        Dim tmp() As Double
        Dim dim2() As Double
        Dim dimLength As Integer = 256
        Dim iDim As Integer
        ReDim dim2(dimLength - 1)
        ReDim tmp(1)
        ' Buffer registers are read as signed values only during this loop and are set back to
        ' unsigned afterward.
        Reg("X_BUF").IsTwosComp = True
        Reg("Y_BUF").IsTwosComp = True
        Reg("Z_BUF").IsTwosComp = True
        For iDim = 0 To dimLength - 1
            ' The wait result is not checked, so after a cancel the loop keeps reading without
            ' waiting.
            waitForGPIO()
            Select Case axisSelected
                Case iVIBEcontrol.axis.x
                    tmp = Dut.ReadScaledValue(Reg("X_BUF"), 1)
                Case iVIBEcontrol.axis.y
                    tmp = Dut.ReadScaledValue(Reg("Y_BUF"), 1)
                Case iVIBEcontrol.axis.z
                    tmp = Dut.ReadScaledValue(Reg("Z_BUF"), 1)
            End Select
            ' If axisSelected is none of x, y or z, tmp keeps its zeroed two-element array, every
            ' sample is 0 and no sensor array is assigned.
            dim2(iDim) = tmp(0)
        Next
        Select Case axisSelected
            Case iVIBEcontrol.axis.x
                Sensor(sensorSelected).dataX = dim2
            Case iVIBEcontrol.axis.y
                Sensor(sensorSelected).dataY = dim2
            Case iVIBEcontrol.axis.z
                Sensor(sensorSelected).dataZ = dim2
        End Select
        Reg("X_BUF").IsTwosComp = False
        Reg("Y_BUF").IsTwosComp = False
        Reg("Z_BUF").IsTwosComp = False
        retval = True
        Return retval
    End Function
    ''' <summary>
    ''' Like waitForRealTimeData, but it sets up BFspi's ready pin and data-ready settings instead
    ''' of polling ioPin between reads. It always returns True.
    ''' </summary>
    Function waitForRealTimeDataREADYPIN() As Boolean Implements iVIBEcontrol.waitForRealTimeDataREADYPIN
        Dim retval As Boolean = False
        ' enable DR pin
        Dim tmp() As Double
        Dim dim2() As Double
        Dim statusBit As Boolean
        Dim dimLength As Integer = 256
        Dim iDim As Integer
        Dim rPin As PinObject

        ReDim dim2(dimLength - 1)
        ReDim tmp(1)
        statusBit = ioPin.Read
        'propagate changes to device
        rPin = BFspi.ReadyPin
        ' The ready pin is set to bit 1, non-inverted, with DrPolarity False, and then assigned
        ' back so BFspi takes the change before DrActive is turned on.
        rPin.Bit = 1
        rPin.Invert = False
        BFspi.ReadyPin = rPin
        BFspi.DrPolarity = False
        ' DrActive stays on for all 256 reads and is turned off right after the loop.
        BFspi.DrActive = True
        Reg("X_BUF").IsTwosComp = True
        Reg("Y_BUF").IsTwosComp = True
        Reg("Z_BUF").IsTwosComp = True

        For iDim = 0 To dimLength - 1
            Select Case axisSelected
                Case iVIBEcontrol.axis.x
                    tmp = Dut.ReadScaledValue(Reg("X_BUF"), 1)
                Case iVIBEcontrol.axis.y
                    tmp = Dut.ReadScaledValue(Reg("Y_BUF"), 1)
                Case iVIBEcontrol.axis.z
                    tmp = Dut.ReadScaledValue(Reg("Z_BUF"), 1)
            End Select
            dim2(iDim) = tmp(0)
        Next
        ' Data-ready handling is turned off before the ready pin is reassigned, so later plain
        ' reads are not affected.
        BFspi.DrActive = False

        rPin.Bit = 1
        BFspi.ReadyPin = rPin
        rPin.Invert = True


        Select Case axisSelected
            Case iVIBEcontrol.axis.x
                Sensor(sensorSelected).dataX = dim2
            Case iVIBEcontrol.axis.y
                Sensor(sensorSelected).dataY = dim2
            Case iVIBEcontrol.axis.z
                Sensor(sensorSelected).dataZ = dim2
        End Select
        Reg("X_BUF").IsTwosComp = False
        Reg("Y_BUF").IsTwosComp = False
        Reg("Z_BUF").IsTwosComp = False
        retval = True

        Return retval
    End Function




    ''' <summary>
    ''' Only the value 1 is accepted; any other value shows a warning and leaves the selection at 1.
    ''' </summary>
    Property sensorSelected() As Integer Implements iVIBEcontrol.sensorSelected
        Get
            sensorSelected = _sensorSelected
        End Get
        Set(ByVal Value As Integer)
            If Value <> 1 Then
                Dim tmp As String = "ERROR:   16228 Control module" + vbCrLf
                tmp = tmp + "16228 cannot select sensor ( " + Value.ToString + " )"
                MsgBox(tmp, MsgBoxStyle.Exclamation)
            Else
                _sensorSelected = Value
            End If
        End Set

    End Property
    Property SensorsOnNetwork() As iVIBEcontrol.SensorOnNetworkClass Implements iVIBEcontrol.SensorsOnNetwork
        Get
            SensorsOnNetwork = _SensorsOnNetwork
        End Get
        Set(ByVal Value As iVIBEcontrol.SensorOnNetworkClass)
            _SensorsOnNetwork = Value
        End Set

    End Property
    Property BFspi() As iSensorSpi Implements iVIBEcontrol.BFspi
        Get
            BFspi = _BFspi
        End Get
        Set(ByVal Value As iSensorSpi)
            _BFspi = Value
        End Set
    End Property

    Property Alarms() As AlarmsClass Implements iVIBEcontrol.Alarms
        Get
            Alarms = _alarms
        End Get
        Set(ByVal Value As AlarmsClass)
            _alarms = Value
        End Set
    End Property

    Property recInfo() As iVIBEcontrol.RecInfoClass Implements iVIBEcontrol.recInfo
        Get
            recInfo = _recinfo
        End Get
        Set(ByVal Value As iVIBEcontrol.RecInfoClass)
            _recinfo = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the X, Y and Z alarm status registers and returns them in that order as a
    ''' three-element list.
    ''' </summary>
    Function AlarmStatusRead() As List(Of UInt32) Implements iVIBEcontrol.AlarmStatusRead
        Dim aStatx As UInt32
        Dim aStaty As UInt32
        Dim aStatz As UInt32
        AlarmStatusRead = New List(Of UInt32)
        aStatx = Dut.ReadUnsigned(Reg("ALM_X_STAT"))
        aStaty = Dut.ReadUnsigned(Reg("ALM_Y_STAT"))
        aStatz = Dut.ReadUnsigned(Reg("ALM_Z_STAT"))
        AlarmStatusRead.Add(aStatx)
        AlarmStatusRead.Add(aStaty)
        AlarmStatusRead.Add(aStatz)
        Return AlarmStatusRead
    End Function

    ''' <summary>
    ''' Returns four alarm tables, one per SRO bank 0 to 3; each preset entry is replaced by the
    ''' table that AlarmsReadSRO builds.
    ''' </summary>
    Overridable Function AlarmsReadAll() As AlarmsClass.LsbValuesArray() Implements iVIBEcontrol.AlarmsReadAll

        Dim tmp As AlarmsClass.LsbValuesArray()
        Dim SRO As Integer
        ReDim tmp(3)
        tmp(0) = New AlarmsClass.LsbValuesArray
        tmp(1) = New AlarmsClass.LsbValuesArray
        tmp(2) = New AlarmsClass.LsbValuesArray
        tmp(3) = New AlarmsClass.LsbValuesArray
        ' Each pass issues 6 pointer selections, so a full read is 24 pointer cycles.
        For SRO = 0 To 3
            tmp(SRO) = AlarmsReadSRO(SRO)
        Next
        Return tmp
    End Function
    ''' <summary>
    ''' Reads alarm entries 1 to 6 of one bank by loading ALM_PNTR, writing &amp;H4000 to COMMAND,
    ''' and then reading the frequency band and the two magnitude limits for each axis.
    ''' </summary>
    Function AlarmsReadSRO(ByVal SROpt As Integer) As AlarmsClass.LsbValuesArray Implements iVIBEcontrol.AlarmsReadSRO
        Dim ptr As UInt32 = 0
        Dim entry As UInt32
        Dim frequencyLow As UInt32
        Dim tmp As AlarmsClass.LsbValuesArray
        Dim sroOffset As UInt32 = 0

        entry = 0
        frequencyLow = 0
        tmp = New AlarmsClass.LsbValuesArray

        For entry = 1 To 6


            ' The bank number goes in the upper byte and the entry in the low bits; for example,
            ' bank 2, entry 3 gives 512 Or 3 = &H0203.
            sroOffset = SROpt * 2 ^ 8
            ptr = sroOffset Or entry
            Dut.WriteUnsigned(Reg("ALM_PNTR"), ptr)
            ' The command must follow the pointer write and come before the reads, so the values
            ' read belong to the entry just selected.
            Dut.WriteUnsigned(Reg("COMMAND"), &H4000)
            frequencyLow = Dut.ReadUnsigned(Reg("ALM_F_LOW"))
            ' Entries are stored at indexes 1 to 6 of each array; index 0 is never filled.
            tmp.frequencyLow(entry) = frequencyLow
            tmp.frequencyHigh(entry) = Dut.ReadUnsigned(Reg("ALM_F_HIGH"))
            tmp.X1(entry) = Dut.ReadUnsigned(Reg("ALM_X_MAG1"))
            tmp.X2(entry) = Dut.ReadUnsigned(Reg("ALM_X_MAG2"))
            tmp.Y1(entry) = Dut.ReadUnsigned(Reg("ALM_Y_MAG1"))
            tmp.Y2(entry) = Dut.ReadUnsigned(Reg("ALM_Y_MAG2"))
            tmp.Z1(entry) = Dut.ReadUnsigned(Reg("ALM_Z_MAG1"))
            tmp.Z2(entry) = Dut.ReadUnsigned(Reg("ALM_Z_MAG2"))

        Next entry
        Return tmp

    End Function
    ''' <summary>
    ''' Writes all 24 alarm entries (banks 0 to 3, entries 1 to 6) from aLsbs, so aLsbs needs at
    ''' least four tables, each indexable up to 6.
    ''' </summary>
    Overridable Sub AlarmsWrite(ByVal aLsbs() As AlarmsClass.LsbValuesArray) Implements iVIBEcontrol.AlarmsWrite
        ' write settings array to Dut
        ' operations sequence:  select Alarm register address, write new value
        Dim ptr As UInt32
        Dim SRO As Integer
        Dim entry As Integer
        Dim bankOffset As UInt32

        ptr = 0
        entry = 0
        bankOffset = 0
        ' A single &H200 command with a 220 ms wait comes before any entry is written.
        Dut.WriteUnsigned(Reg("COMMAND"), &H200)
        Threading.Thread.Sleep(220)
        For SRO = 0 To 3
            For entry = 1 To 6

                ' The pointer layout matches AlarmsReadSRO: SRO times 256 in the upper byte.
                bankOffset = SRO * 2 ^ 8
                ' For example, bank 3, entry 6 gives &H0306.
                ptr = bankOffset Or entry
                Dut.WriteUnsigned(Reg("ALM_PNTR"), ptr)
                Dut.WriteUnsigned(Reg("ALM_F_LOW"), aLsbs(SRO).frequencyLow(entry))
                Dut.WriteUnsigned(Reg("ALM_F_HIGH"), aLsbs(SRO).frequencyHigh(entry))
                Dut.WriteUnsigned(Reg("ALM_X_MAG1"), aLsbs(SRO).X1(entry))
                Dut.WriteUnsigned(Reg("ALM_X_MAG2"), aLsbs(SRO).X2(entry))
                Dut.WriteUnsigned(Reg("ALM_Y_MAG1"), aLsbs(SRO).Y1(entry))
                Dut.WriteUnsigned(Reg("ALM_Y_MAG2"), aLsbs(SRO).Y2(entry))
                Dut.WriteUnsigned(Reg("ALM_Z_MAG1"), aLsbs(SRO).Z1(entry))
                Dut.WriteUnsigned(Reg("ALM_Z_MAG2"), aLsbs(SRO).Z2(entry))
                ' Each entry ends with an &H1000 command and a 20 ms pause, so the loop alone
                ' takes at least about 480 ms plus the bus time.
                Dut.WriteUnsigned(Reg("COMMAND"), &H1000)
                Threading.Thread.Sleep(20)

            Next entry
        Next SRO
    End Sub
    ''' <summary>
    ''' Reads both record-info registers and decodes them into recInfo; ReadBuffers calls it to get
    ''' the current range.
    ''' </summary>
    Sub RecInfo_Read() Implements iVIBEcontrol.RecInfo_Read
        Dim Info1 As UInt32
        Dim Info2 As UInt32
        Info1 = Dut.ReadUnsigned(Reg("REC_INFO1"))
        Info2 = Dut.ReadUnsigned(Reg("REC_INFO2"))
        RecInfo_Decode(Info1, Info2)

    End Sub
    ''' <summary>
    ''' Unpacks the record-info words into recInfo: bits 15-14 of Info1 give sampleRateOpt, bits
    ''' 11-10 give the range, and the low nibble of Info2 gives AvgCnt, which also sets Fmax.
    ''' </summary>
    Sub RecInfo_Decode(ByVal Info1 As UInt32, ByVal Info2 As UInt32) Implements iVIBEcontrol.RecInfo_Decode
        Dim rangeOpt As Double
        Dim tmp As Double
        tmp = &HC000
        ' For example, Info1 = &H8400 gives (&H8000) / 16384 = 2 for sampleRateOpt, and (&H400) /
        ' 1024 = 1 for the range field.
        recInfo.sampleRateOpt = (Info1 And tmp) / (2 ^ 14)
        tmp = &HC00
        rangeOpt = (Info1 And tmp) / (2 ^ 10)
        ' The two-bit range field maps 0, 1, 2, 3 to 1, 5, 10, 20 g; because the field is masked,
        ' no other value can occur.
        Select Case rangeOpt
            Case 0
                recInfo.RangeG = 1
            Case 1
                recInfo.RangeG = 5
            Case 2
                recInfo.RangeG = 10
            Case 3
                recInfo.RangeG = 20
        End Select
        ' decode output-averaging counts
        tmp = &HF
        ' Only the low four bits count, so AvgCnt ranges from 0 to 15.
        recInfo.AvgCnt = Info2 And tmp
        Dim Fmax As Single
        Fmax = 10240
        ' Fmax halves for each step of AvgCnt; AvgCnt 3 gives 10240 / 8 = 1280.
        recInfo.Fmax = Fmax / (2 ^ recInfo.AvgCnt)
    End Sub
    ''' <summary>
    ''' Same 0 to 3 mapping to 1, 5, 10, 20 as RecInfo_Decode, except that any other code falls back
    ''' to 1.
    ''' </summary>
    Private Function decodeCTRL2range(ByVal rcc As Double) As Integer
        Select Case rcc
            Case 0
                decodeCTRL2range = 1
            Case 1
                decodeCTRL2range = 5
            Case 2
                decodeCTRL2range = 10
            Case 3
                decodeCTRL2range = 20
            Case Else
                decodeCTRL2range = 1
        End Select

    End Function

    ''' <summary>
    ''' Passes the register list and sample count straight to Dut.ReadScaledValue and returns its
    ''' array.
    ''' </summary>
    Overridable Function readSelectedAxis(ByVal reglist As IEnumerable(Of RegClass), ByVal nSamples As UInt32) As Double() Implements iVIBEcontrol.readSelectedAxis
        Dim retVal(-1) As Double
        retVal = Dut.ReadScaledValue(reglist, nSamples)
        Return retVal
    End Function
    ''' <summary>
    ''' The low two bits of REC_CTRL1 select the mode. Assigning through the RecordMode property
    ''' also resends the matching mode command and resets BufferWidth.
    ''' </summary>
    Sub RecordControl_Read() Implements iVIBEcontrol.RecordControl_Read
        Dim cntrlWrd As UInt32
        cntrlWrd = Dut.ReadUnsigned(Reg("REC_CTRL1"))
        ' Codes 0 to 3 map to manual FFT, automatic FFT, manual time and real time; the mask rules
        ' out any other value.
        Select Case (cntrlWrd And &H3)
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
    ''' <summary>
    ''' Setting a mode also fixes how many samples per axis ReadBuffers will read, so it must be set
    ''' before a capture is read.
    ''' </summary>
    Property RecordMode() As iVIBEcontrol.CapMode Implements iVIBEcontrol.RecordMode
        Get
            RecordMode = _recordMode
        End Get
        Set(ByVal Value As iVIBEcontrol.CapMode)
            ' The stored mode changes even if the command write below fails, because writeCommand
            ' only shows a message box.
            _recordMode = Value
            ' Real time reads 1 sample, both FFT modes read 256, and manual time reads 512.
            Select Case Value
                Case adisInterface.iVIBEcontrol.CapMode.realTimeDomain
                    BufferWidth = 1
                    writeCommand("Record Mode Real Time")
                Case adisInterface.iVIBEcontrol.CapMode.manualFFT
                    BufferWidth = 256
                    writeCommand("Record Mode Manual FFT")
                Case adisInterface.iVIBEcontrol.CapMode.AutomaticFFT
                    BufferWidth = 256
                    writeCommand("Record Mode Automatic FFT")
                Case adisInterface.iVIBEcontrol.CapMode.manualTimeDomain
                    BufferWidth = 512
                    writeCommand("Record Mode Manual Time")
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Number of samples per axis used by ReadBuffers and by the real-time branch of
    ''' GetDataLogText.
    ''' </summary>
    Property BufferWidth() As Integer Implements iVIBEcontrol.BufferWidth
        Get
            BufferWidth = _bufferWidth
        End Get
        Set(ByVal Value As Integer)
            _bufferWidth = Value
        End Set
    End Property
    ''' <summary>
    ''' Writes the byte &amp;HE8 to address &amp;HE8, the same write CancelOp repeats in its loop.
    ''' </summary>
    Overridable Sub writeEscape() Implements iVIBEcontrol.writeEscape
        Dut.WriteRegByte(&HE8, &HE8)
    End Sub

    ''' <summary>
    ''' Switches the device to real-time recording and reads 116 signed samples from the selected
    ''' axis into the selected sensor.
    ''' </summary>
    Sub RealTimeSamplingInitialize() Implements iVIBEcontrol.RealTimeSamplingInitialize
        ' The command is sent directly, so RecordMode and BufferWidth keep their previous values.
        writeCommand("Record Mode Real Time")
        Reg("X_BUF").IsTwosComp = True
        Reg("Y_BUF").IsTwosComp = True
        Reg("Z_BUF").IsTwosComp = True
        ' The buffer registers are left signed after this read, and no array is filled if
        ' axisSelected is none of x, y or z.
        If axisSelected = iVIBEcontrol.axis.x Then
            Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("X_BUF"), 116)
        ElseIf axisSelected = iVIBEcontrol.axis.y Then
            Sensor(sensorSelected).dataY = Dut.ReadScaledValue(Reg("Y_BUF"), 116)
        ElseIf axisSelected = iVIBEcontrol.axis.z Then
            Sensor(sensorSelected).dataZ = Dut.ReadScaledValue(Reg("Z_BUF"), 116)
        End If

    End Sub
    ''' <summary>
    ''' Sets userCancel first, which ends any waitForGPIO, waitForGPIO2Levels or waitForDR loop that
    ''' is running on another thread.
    ''' </summary>
    Function CancelOp() As Boolean Implements iVIBEcontrol.CancelOp
        userCancel = True
        Dim tmpBool As Boolean = True
        If RecordMode = iVIBEcontrol.CapMode.manualFFT Or _
        RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Or _
        RecordMode = iVIBEcontrol.CapMode.manualTimeDomain Then
            ' only manual mode response does not wait for DR
            ' error workaround, loop until error bit is clear
            Dim tmp As UInt32 = 0
            Dim i As Integer = 0
            Dim statusCode As Integer = 0
            ' Up to 100 rounds of escape write, 1 ms pause and STATUS read, so the loop takes at
            ' least about 100 ms before it gives up.
            Do
                '  write escape command to CTRL1_H register
                '  ...will also take care of other-mode waits-----------
                Dut.WriteRegByte(&HE8, &HE8)
                Threading.Thread.Sleep(1)
                tmp = Dut.ReadUnsigned(Reg("STATUS"))
                statusCode = (tmp And &H80) / &H80
                i += 1
            Loop Until (statusCode = 0 Or i >= 100)
            tmpBool = (statusCode = 0)
            ' Automatic FFT also needs a record start/stop command after the escape loop.
            If RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
                writeCommand("Record start/stop")
            End If
        ElseIf RecordMode = iVIBEcontrol.CapMode.realTimeDomain Then
            ' Real-time mode only toggles record start/stop; there is no escape loop, so the
            ' result stays True.
            writeCommand("Record start/stop")
        End If
        ' The result is False only when STATUS bit 7 did not clear.
        Return tmpBool
    End Function
    Sub RealTimeStop() Implements iVIBEcontrol.RealTimeStop
    End Sub

    ''' <summary>
    ''' Starts a recording; the end of it is detected by waitForCapture.
    ''' </summary>
    Overridable Sub AquireBufData() Implements iVIBEcontrol.AquireBufData
        ' begin cycle that will end with DR
        writeCommand("Record start/stop")

    End Sub
    ''' <summary>
    ''' Configures SPI timing and DIO_CTRL only if PROD_ID matches prodNumber; on a mismatch,
    ''' nothing is written and the caller is not told, apart from the message box.
    ''' </summary>
    Sub initializeDUT(ByVal prodNumber As Integer, ByRef Spi As iSensorSpi) Implements iVIBEcontrol.initializeDUT
        Dim tmp As UInt32
        tmp = Dut.ReadUnsigned(Reg("PROD_ID"))
        ' The comparison is numeric, so prodNumber must hold the plain PROD_ID value read from the
        ' device.
        If tmp <> prodNumber Then
            Dim emsg As String = ""
            emsg = emsg + "The selected device number, " + prodNumber.ToString + ", does not match" + vbCrLf
            emsg = emsg + "the PROD_ID register value, " + tmp.ToString + ", read from the device."
            emsg = emsg + vbCrLf + vbCrLf + "Cannot complete DUT initialization."
            emsg = emsg + vbCrLf + vbCrLf + "Please check your device selection."
            MsgBox(emsg, MsgBoxStyle.Critical)
        Else
            ' The SPI clock is 2.4 MHz with 50 stall cycles, set on the Spi passed in rather than
            ' on BFspi.
            Spi.SclkFrequency = 2400000
            Spi.StallCycles = 50
            Dim writeWord As UInt16 = &HD
            Dut.WriteUnsigned(Reg("DIO_CTRL"), writeWord)
            SensorsOnNetwork.setActive(1)
        End If

    End Sub
    ''' <summary>
    ''' Waits for the capture-done signal on the GPIO line and then reads all three buffers,
    ''' returning False without reading if the wait was cancelled.
    ''' </summary>
    Function waitForCapture(Optional ByVal TwoLevels As Boolean = False) As Boolean Implements iVIBEcontrol.waitForCapture
        Dim retval As Boolean = False
        ' In automatic FFT mode the two-level wait is used unless AutoModeOne is set.
        If RecordMode = iVIBEcontrol.CapMode.AutomaticFFT And _
        Not AutoModeOne Then
            retval = waitForGPIO2Levels()
        Else
            retval = waitForGPIO()
            ' Clearing AutoModeOne here means the single-level wait is used for only one capture
            ' after it is set.
            AutoModeOne = False
        End If
        ' A cancelled wait returns before ReadBuffers, so the sensor arrays keep their previous
        ' data.
        If retval = False Then
            Return False
        Else
            ReadBuffers()
            retval = True
            Return retval
        End If
    End Function
    ''' <summary>
    ''' Reads BufferWidth samples for X, Y and Z, then divides each one by a range-based divisor.
    ''' FFT modes read unsigned values and the time modes read signed ones.
    ''' </summary>
    Sub ReadBuffers() Implements iVIBEcontrol.ReadBuffers
        Dim rngDiv As Double
        rngDiv = 1

        Dim twosComp As Boolean = True
        ' FFT records are read as unsigned magnitudes; both time modes read signed samples.
        If RecordMode = iVIBEcontrol.CapMode.manualFFT Or RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
            twosComp = False
        End If
        Reg("X_BUF").IsTwosComp = twosComp
        Reg("Y_BUF").IsTwosComp = twosComp
        Reg("Z_BUF").IsTwosComp = twosComp
        ' The array lengths come from BufferWidth, which the scaling loop below relies on.
        Sensor(sensorSelected).dataX = Dut.ReadScaledValue(Reg("X_BUF"), CUInt(BufferWidth))
        Sensor(sensorSelected).dataY = Dut.ReadScaledValue(Reg("Y_BUF"), CUInt(BufferWidth))
        Sensor(sensorSelected).dataZ = Dut.ReadScaledValue(Reg("Z_BUF"), CUInt(BufferWidth))
        ' recInfo must be refreshed before RangeG picks the divisor.
        RecInfo_Read()
        '' grab range to calculate conversion factor:
        Select Case recInfo.RangeG - 1
            ' RangeG minus 1 chooses the divisor: 1 g gives 20, 5 g gives 4, 10 g gives 2, and 20
            ' g gives 1.
            Case 0
                rngDiv = 20
            Case 4
                rngDiv = 4
            ' These cases leave rngDiv at 1 without a message.
            Case 2, 6, 11
            Case 9
                rngDiv = 2
            Case 19
                rngDiv = 1

            Case Else
                MsgBox("unknown Rec_Ctrl1 code")

        End Select
        '' temporary test datalogger fix
        If Not twosComp Then
            ' FFT data is divided by twice the divisor; for example, 5 g in manual FFT divides by
            ' 8.
            rngDiv *= 2
        End If
        ' Each sample is divided in place, so calling ReadBuffers again rereads the device rather
        ' than scaling twice.
        For i As Integer = 0 To BufferWidth - 1
            Sensor(sensorSelected).dataX(i) /= rngDiv
            Sensor(sensorSelected).dataY(i) /= rngDiv
            Sensor(sensorSelected).dataZ(i) /= rngDiv
        Next

        ' Buffer registers are always left signed after this, whatever mode was read.
        Reg("X_BUF").IsTwosComp = True
        Reg("Y_BUF").IsTwosComp = True
        Reg("Z_BUF").IsTwosComp = True
    End Sub
    ''' <summary>
    ''' Reads DAY_MONTH and YEAR in one call, converts each from BCD, and packs them as day times
    ''' 10000 plus year.
    ''' </summary>
    Function GetCalDate() As Integer Implements iVIBEcontrol.GetCalDate
        ' read register contents and pack into an int
        Dim day, year As Integer
        Dim dateRegs(1) As RegClass
        dateRegs(0) = Reg("DAY_MONTH")
        dateRegs(1) = Reg("YEAR")
        Dim calDay() As UInt32 = Dut.ReadUnsigned(dateRegs)

        day = bcd2dec(calDay(0))
        year = bcd2dec(calDay(1))
        ' Either register holding a nibble above 9 makes the whole result -1.
        If day < 0 Or year < 0 Then
            Return -1
        Else
            ' For example, DAY_MONTH &H0123 gives 123 and YEAR &H0045 gives 45, packed as 1230045.
            Return day * 10000 + year
        End If
    End Function
    ''' <summary>
    ''' A positive externalFrequency is returned as is; otherwise the rate comes from the upper byte
    ''' of SMPL_PRD.
    ''' </summary>
    Overridable Function SampleRateGet(Optional ByVal externalFrequency As Double = 0) As Double Implements iVIBEcontrol.SampleRateGet
        Dim sr As Double
        Dim msb As Double
        Dim opt As UInt32

        ' default setting:  Fs = 819.2 Hz / 2^opt
        If externalFrequency > 0 Then
            ' if External Sample clock, then, externalFrequency is sampleRate
            sr = externalFrequency
        Else
            ' Only bits 15-8 of SMPL_PRD are used; the low byte has no effect.
            opt = Dut.ReadUnsigned(Reg("SMPL_PRD"))
            msb = opt And &HFF00
            msb /= (2 ^ 8)
            ' An upper byte of 2 gives 819.2 / 4 = 204.8 Hz, and 0 gives 819.2 Hz.
            sr = 819.2 / (2 ^ msb)
        End If

        Return sr
    End Function
    ''' <summary>
    ''' Builds delimited text lines for a data log. Real-time mode gives numbered samples of the
    ''' selected axis; other modes read status and alarm registers fresh from the device and then
    ''' list the stored X, Y and Z samples.
    ''' </summary>
    Function GetDataLogText(ByVal delim As String) As System.Collections.Generic.List(Of String) Implements iVIBEcontrol.GetDataLogText
        Dim idx As Integer = 0
        Dim pointNumber As Integer = 0
        Dim i As Integer = 0
        Dim tmp As UInt32
        Dim dx As Double
        GetDataLogText = New System.Collections.Generic.List(Of String)

        ' Real-time mode logs only the selected axis and numbers the points from 1.
        If RecordMode = iVIBEcontrol.CapMode.realTimeDomain Then
            dx = 0
            ' After RecordMode is set to real time, BufferWidth is 1, so this loop writes a single
            ' line unless BufferWidth has been changed since.
            For i = 0 To BufferWidth - 1

                idx = i
                Select Case axisSelected
                    Case iVIBEcontrol.axis.x
                        dx = Sensor(sensorSelected).dataX(i)
                    Case iVIBEcontrol.axis.y
                        dx = Sensor(sensorSelected).dataY(i)
                    Case iVIBEcontrol.axis.z
                        dx = Sensor(sensorSelected).dataZ(i)
                End Select
                pointNumber = i + 1
                GetDataLogText.Add( _
                    pointNumber.ToString + delim + _
                    dx.ToString)
            Next
        Else

            ' These registers are read at call time, so they show the device's current state
            ' rather than what it was at capture.
            tmp = Dut.ReadUnsigned(Reg("REC_INFO1"))
            GetDataLogText.Add( _
                    "REC_INFO1" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("REC_INFO2"))
            GetDataLogText.Add( _
                    "REC_INFO2" + delim + _
                    tmp.ToString)
            ' STATUS is written to the log under the label DIAG_STAT.
            tmp = Dut.ReadUnsigned(Reg("STATUS"))
            GetDataLogText.Add( _
                    "DIAG_STAT" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_X_STAT"))
            GetDataLogText.Add( _
                    "ALM_X_STAT" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_Y_STAT"))
            GetDataLogText.Add( _
                    "ALM_Y_STAT" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_Z_STAT"))
            GetDataLogText.Add( _
                    "ALM_Z_STAT" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_X_PEAK"))
            GetDataLogText.Add( _
                    "ALM_X_PEAK" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_Y_PEAK"))
            GetDataLogText.Add( _
                    "ALM_Y_PEAK" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_Z_PEAK"))
            GetDataLogText.Add( _
                    "ALM_Z_PEAK" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_X_FREQ"))
            GetDataLogText.Add( _
                    "ALM_X_FREQ" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_Y_FREQ"))
            GetDataLogText.Add( _
                    "ALM_Y_FREQ" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("ALM_Z_FREQ"))
            GetDataLogText.Add( _
                    "ALM_Z_FREQ" + delim + _
                    tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("TIME_STAMP_H"))
            GetDataLogText.Add( _
                "TIME_STAMP_H" + delim + _
                tmp.ToString)
            tmp = Dut.ReadUnsigned(Reg("TIME_STAMP_L"))
            GetDataLogText.Add( _
                "TIME_STAMP_L" + delim + _
                tmp.ToString)

            Dim dxValue As Double
            Dim dyValue As Double
            Dim dzValue As Double
            ' A header row comes after the register lines; each later row holds a 1-based index
            ' and the three axis values.
            GetDataLogText.Add("Sample #" + delim + "X axis" + delim + "Y axis" + delim + "Z axis")
            ' The row count follows dataX, so dataY and dataZ must be at least as long.
            For i = 0 To Sensor(sensorSelected).dataX.Length - 1
                dxValue = Sensor(sensorSelected).dataX(i)
                dyValue = Sensor(sensorSelected).dataY(i)
                dzValue = Sensor(sensorSelected).dataZ(i)
                pointNumber = i + 1
                GetDataLogText.Add(pointNumber.ToString _
                                   + delim + dxValue.ToString _
                                   + delim + dyValue.ToString _
                                   + delim + dzValue.ToString)
            Next
        End If

    End Function
    ''' <summary>
    ''' Converts the BCD REV register to a decimal and divides by 100, returning -1 for non-BCD
    ''' contents.
    ''' </summary>
    Function GetRevision() As Double Implements iVIBEcontrol.GetRevision
        ' read register contents and pack into an int
        Dim bcd As Integer

        bcd = bcd2dec(Dut.ReadUnsigned(Reg("REV")))
        If bcd < 0 Then
            Return -1
        Else
            ' For example, REV &H0105 gives 105 and returns 1.05.
            Return bcd / 100
        End If
    End Function
    ''' <summary>
    ''' Returns PROD_ID as read, with no BCD conversion.
    ''' </summary>
    Overridable Function ProductNumberGet() As Integer Implements iVIBEcontrol.ProductNumberGet
        ' read register contents and pack into an int
        Dim prodnum As Integer

        prodnum = Dut.ReadUnsigned(Reg("PROD_ID"))
        Return prodnum
    End Function
    ''' <summary>
    ''' Writes flashWord to the flashReg register and then blocks for flashDelay ms (1200 by
    ''' default) before returning.
    ''' </summary>
    Sub UpdateFlash() Implements iVIBEcontrol.UpdateFlash
        Dut.WriteUnsigned(Reg(flashReg), flashWord)
        Threading.Thread.Sleep(flashDelay)
    End Sub
    ''' <summary>
    ''' Reads the two endurance registers in one call and joins them into a 32-bit count.
    ''' </summary>
    Function ReadEndurance() As UInt32 Implements iVIBEcontrol.ReadEndurance
        Dim regs(1) As RegClass
        regs(0) = Reg("ENDURANCE_UPR")
        regs(1) = Reg("ENDURANCE_LWR")
        Dim rtn() As UInt32 = Dut.ReadUnsigned(regs)
        ' The upper word is shifted into bits 31-16; upper 1 and lower 2 give 65538.
        Return (rtn(0) << 16) Or rtn(1)
    End Function
    ''' <summary>
    ''' Changes only the low three bits of MSC_CTRL: bit 2 for enable, bit 1 for polarity, and bit 0
    ''' for the DIO line minus 1.
    ''' </summary>
    Overridable Sub SetupDataReady(ByVal dio As Integer, _
                                        ByVal Enable As Boolean, _
                                        ByVal Polarity As Boolean) _
                                        Implements iVIBEcontrol.SetupDataReady
        ' dio values outside 1 to 2 throw before anything is read or written.
        If 1 > dio Or dio > 2 Then
            Throw New System.ArgumentException("DIO must be in the range 1 to 2.")
        End If
        Dim val As UInt32
        ' The read-modify-write keeps bits 15-3 as the device reports them.
        val = Dut.ReadUnsigned(Reg("MSC_CTRL")) And &HFFF8
        If Enable Then
            val = val Or &H4
        End If
        If Polarity Then
            val = val Or &H2
        End If
        ' Subtraction binds tighter than Or, so dio 2 with enable on and polarity off gives low
        ' bits 101 = 5.
        val = val Or dio - 1
        Dut.WriteUnsigned(Reg("MSC_CTRL"), val)
    End Sub
    Overridable Sub EnableExternalTrigger(ByVal enable As Boolean) Implements iVIBEcontrol.EnableExternalTrigger
        ' used only in Manual time mode
    End Sub
    ''' <summary>
    ''' Writes &amp;H80 to COMMAND and returns at once with no wait.
    ''' </summary>
    Sub ResetDut() Implements iVIBEcontrol.ResetDut
        Dut.WriteUnsigned(Reg("COMMAND"), &H80)
    End Sub

    ''' <summary>
    ''' Looks up the named command, finds its register by the command's RegLabel, and hands both to
    ''' Dut.WriteCommand.
    ''' </summary>
    Overridable Sub writeCommand(ByVal cmdKey As String) Implements iVIBEcontrol.writeCommand
        Dim tmpCmd As CommandClass = Nothing
        Try
            ' An unknown key or a failed write lands in the Catch, so callers never see an
            ' exception, only the message box.
            tmpCmd = cmdCollection(cmdKey)

            Dim tmpReg As RegClass = Reg(tmpCmd.RegLabel)

            Dut.WriteCommand(tmpReg, tmpCmd)
        Catch ex As Exception
            ' The message includes the key, so a misspelled command name can be identified.
            Dim msg As String = vbCrLf + "writeCommand (" + cmdKey + ") was not executed."

            MsgBox(ex.Message + msg, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Waits for STATUS bit 7 to read 0, then for it to read 1, polling about every millisecond. It
    ''' has no timeout: only userCancel, set from elsewhere, ends a wait early, and it returns True
    ''' even then.
    ''' </summary>
    Function waitForDR() As Boolean Implements iVIBEcontrol.waitForDR
        Dim errorCount As Integer = 0
        Dim retval As Boolean = True
        userCancel = False
        ' userCancel is cleared just before this loop, so a cancel issued before the call has no
        ' effect.
        Do While (userCancel = False And retval = True)
            ' de-bounce DR pin, wait until low
            Dim tmp As UInt32 = Dut.ReadUnsigned(Reg("STATUS"))
            If ((tmp And &H80) / &H80) = 0 Then
                retval = False
            End If
            errorCount = errorCount + 1
            Threading.Thread.Sleep(1)
        Loop
        ' then, allow time for capture to complete
        retval = True
        ' The second phase waits for bit 7 to come back to 1.
        Do While (userCancel = False And retval = True)
            Dim tmp As UInt32 = Dut.ReadUnsigned(Reg("STATUS"))
            If ((tmp And &H80) / &H80) = 1 Then
                retval = False
            End If
            errorCount = errorCount + 1
            Threading.Thread.Sleep(1)
        Loop
        ' The result does not show whether the wait was cancelled.
        Return True
    End Function
    ''' <summary>
    ''' Spins without sleeping until STATUS bit 7 reads 1 or userCancel is set; it does not clear
    ''' userCancel first, and it always returns True.
    ''' </summary>
    Function waitForDRstatusLevel() As Boolean
        Dim errorCount As Integer = 0
        Dim retval As Boolean = True
        retval = True
        ' A userCancel still set from an earlier cancel makes this return at once.
        Do While (userCancel = False And retval = True)
            ' de-bounce DR pin, wait until low
            Dim tmp As UInt32 = Dut.ReadUnsigned(Reg("STATUS"))
            If ((tmp And &H80) / &H80) = 1 Then
                retval = False
            End If
            errorCount = errorCount + 1
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Does one gated PROD_ID read with BFspi data-ready handling turned on, and returns False only
    ''' if that read throws.
    ''' </summary>
    Function waitForSDP() As Boolean
        '' read SDP functions will wait until proper INT states, then return
        Dim retval As Boolean = True
        Dim tmpReg As New RegMapCollection
        tmpReg.Add(Reg("PROD_ID"))
        ' The polarity is set to True here, the opposite of waitForRealTimeDataREADYPIN.
        BFspi.DrPolarity = True
        BFspi.DrActive = True
        Try
            Dut.ReadUnsigned(tmpReg, 1)
        Catch ex As Exception
            retval = False
            Threading.Thread.Sleep(1)
        End Try
        ' Data-ready handling is turned off whether or not the read threw.
        BFspi.DrActive = False
        Return retval
    End Function
    ''' <summary>
    ''' Busy-polls ioPin with no sleep until it reads low. It returns True on a low, or False if
    ''' userCancel is set while waiting.
    ''' </summary>
    Function waitForGPIO() As Boolean Implements iVIBEcontrol.waitForGPIO
        ' de-bounce DR pin, wait until low
        Dim retval As Boolean = True
        Dim errorCount As Integer = 0
        Dim status As Boolean = True
        userCancel = False
        ' The pin is read at least once, so a line that is already low returns at once.
        Do
            status = ioPin.Read
            errorCount = errorCount + 1
        Loop While status And Not userCancel
        ' The result is True only when the loop ended on a low read and no cancel happened.
        retval = Not status
        If userCancel Then
            retval = False
        End If

        Return retval
    End Function
    ''' <summary>
    ''' Builds its own GPIO bit 2 on J10, then waits for the line to read high and then low,
    ''' busy-polling both phases. It returns True when the low arrives, or False if cancelled.
    ''' </summary>
    Function waitForGPIO2Levels() As Boolean
        ' de-bounce DR pin, wait until Low and then High
        Dim retval As Boolean = True
        Dim ioPin As gpioBit
        Dim gpioLocal As Gpio
        ' A new Gpio object is made on each call; the local ioPin hides the field of the same
        ' name.
        gpioLocal = dConSdp.NewGpio(SdpConnector.J10Gpio)
        gpioLocal.configOutput(2)
        ioPin = New gpioBit(gpioLocal, 2)
        ioPin.configInput()
        Dim errorCount As Integer = 0
        Dim status As Boolean = True
        userCancel = False
        ' The first phase spins while the pin reads low, so it ends at the first high read.
        Do
            status = ioPin.Read
            errorCount += 1
        Loop While Not status And Not userCancel
        ' The second phase spins while the pin reads high, so the call returns on the following
        ' low.
        Do While status And Not userCancel
            status = ioPin.Read
            errorCount += 1
        Loop

        ' A normal exit always has status False here, so the result depends on userCancel.
        retval = Not status
        If userCancel Then
            retval = False
        End If
        Return retval
    End Function
    Overridable Sub configGPIOdataReady() Implements iVIBEcontrol.configGPIOdataReady

    End Sub
    ''' <summary>
    ''' Multi-sensor operations are not supported for this device; each shows a message box and
    ''' changes no state.
    ''' </summary>
    Sub SensorAdd(ByVal sNum As Integer) Implements iVIBEcontrol.SensorAdd
        MsgBox("adis16228 cannot add sensors", MsgBoxStyle.Critical)
    End Sub
    Sub SensorRemovePreserveID(ByVal sNum As Integer) Implements iVIBEcontrol.SensorRemovePreserveID
        MsgBox("adis16228 cannot remove sensors", MsgBoxStyle.Critical)
    End Sub
    Sub SensorEraseNetID(ByVal sNum As Integer) Implements iVIBEcontrol.SensorEraseNetID
        MsgBox("adis16228 cannot release sensors", MsgBoxStyle.Critical)
    End Sub

    Sub SensorDetectAll() Implements iVIBEcontrol.SensorDetectAll
        MsgBox("adis16228 cannot detect all sensors", MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Turns the low four nibbles of word into a decimal value, returning -1 as soon as any nibble
    ''' is above 9; bits above 15 are ignored.
    ''' </summary>
    Function bcd2dec(ByVal word As UInt32) As Integer Implements iVIBEcontrol.bcd2dec
        bcd2dec = 0
        Dim tmp As Integer
        ' The nibbles are taken least significant first, so nibble i is worth 10 ^ i.
        For i As UInt32 = 0 To 3
            tmp = word And &HF
            If tmp > 9 Then
                ' non-BCD 1010, 1011, 1100, 1101, 1110, 1111
                Return -1
            End If
            ' For example, &H1234 gives 4 + 30 + 200 + 1000 = 1234.
            bcd2dec += tmp * (10 ^ i)
            word = word >> 4
        Next
    End Function
    ''' <summary>
    ''' Inverse of bcd2dec for 0 to 9999, packing one decimal digit per nibble, so 1234 becomes
    ''' &amp;H1234.
    ''' </summary>
    Function dec2bcd(ByVal dec As Integer) As UInt16 Implements iVIBEcontrol.dec2bcd
        dec2bcd = 0
        ' Negative values and values above 9999 throw instead of being truncated to four digits.
        If dec < 0 Or dec > 9999 Then
            Throw New System.ArgumentException("Value passed to dec2bcd out of range. Valid range is 0<=dec<=9999")
        End If

        Dim binVal As UInt16

        ' Digits are taken least significant first, and each goes four bits higher than the one
        ' before.
        For i As Integer = 0 To 3
            binVal = Convert.ToUInt16(dec Mod 10)
            dec2bcd = dec2bcd Or (binVal << (i * 4))
            dec \= 10
        Next
    End Function
    ''' <summary>
    ''' Blocks the calling thread for ms milliseconds.
    ''' </summary>
    Protected Sub Delay(ByVal ms As Integer)
        Threading.Thread.Sleep(ms)
    End Sub
End Class
