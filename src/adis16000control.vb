Imports System.Threading
Imports AdisApi
Imports RegMapClasses
''' <summary>
''' Hub controller for up to six sensor nodes. Node-specific registers are reached by setting
''' sensorSelected, which re-pages the register map. Hub registers (page 0) are not re-paged.
''' </summary>
Public Class adis16000control
    Inherits EventArgs
    Implements iVIBEcontrol
    Protected flashReg As String = "COMMAND_16K"    'the register name of the flash control for the device
    Protected flashWord As UInt32 = 8               'the value that updates the flash
    Protected flashDelay As Integer = 1200          'The time in milliseconds require for the flash upDate to complete
    ''' <summary>
    ''' Slots 1 to 3 are created in the constructor; AlarmStatus(0) stays Nothing.
    ''' </summary>
    Public AlarmStatus(3) As iVIBEcontrol.AlarmStatusClass
    'Named properties
    Private _cmdCollection As CommandCollection
    Private _Reg As RegMapCollection
    Private _DUT As IDutInterface
    Private _Sdp As AdisApi.AdisBase
    Private _BFspi As New iSensorSpi
    Private _AutoModeOne As Boolean
    Private _userCancel As Boolean
    Private _upDateIntervalSec As Double
    Private _axisSelected As New iVIBEcontrol.axis
    ''' <summary>
    ''' Seven slots (0 to 6) so a node number can be used directly as the index. The node loops only
    ''' touch 1 to 6, so slot 0 is never read or written by them.
    ''' </summary>
    Private _sensor(6) As iVIBEcontrol.SensorClass
    Private _alarms As New AlarmsClass
    Private _statusCode As Integer = 0
    Private _sensorSelected As Integer = 1
    Private _SensorsOnNetwork As New iVIBEcontrol.SensorOnNetworkClass
    Protected _recinfo As New iVIBEcontrol.RecInfoClass
    Protected _recordMode As New iVIBEcontrol.CapMode
    Protected _bufferWidth As Integer = 256

    Public Sub New(ByRef Reg As RegMapCollection, _
                   ByRef dutCom As IDutInterface, _
                   ByRef cmdCollection As CommandCollection, _
                   ByRef BFspi As AdisApi.iSensorSpi, _
                   ByRef SDP As AdisBase)
        Try
            Me.DUT = dutCom             ' Allow use of the IDutInterface object.
            Me.Reg = Reg                ' Allow access to the register collection object
            Me.cmdCollection = cmdCollection
            Me.BFspi = BFspi            ' Allow use of the ISensorSPI object
            dConSdp = SDP               ' Allow access to the sdpApi object
            AlarmStatus(1) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(2) = New iVIBEcontrol.AlarmStatusClass
            AlarmStatus(3) = New iVIBEcontrol.AlarmStatusClass
            'create a sensor object for each of possible 6 possible sensor nodes
            For i As Integer = 0 To 6 '7 possible sensors, not a zero base index instead I'm using nodeId 1 to 6.
                Sensor(i) = New iVIBEcontrol.SensorClass
            Next
        Catch exc As Exception
            MsgBox(exc.Message & vbNewLine & "16000control.vb")
        End Try
    End Sub

    Public Property cmdCollection() As CommandCollection
        Get
            Return _cmdCollection
        End Get
        Set(ByVal value As CommandCollection)
            _cmdCollection = value
        End Set
    End Property


    Public Property Reg() As RegMapCollection
        Get
            Return _Reg
        End Get
        Set(ByVal value As RegMapCollection)
            _Reg = value
        End Set
    End Property

    Public Property DUT() As IDutInterface
        Get
            Return _DUT
        End Get
        Set(ByVal value As IDutInterface)
            _DUT = value
        End Set
    End Property

    Public Property dConSdp() As AdisApi.AdisBase Implements iVIBEcontrol.dConSdp
        Get
            Return _Sdp
        End Get
        Set(ByVal value As AdisApi.AdisBase)
            _Sdp = value
        End Set
    End Property

    Public Property BFspi() As iSensorSpi Implements iVIBEcontrol.BFspi
        Get
            Return _BFspi
        End Get
        Set(ByVal value As iSensorSpi)
            _BFspi = value
        End Set
    End Property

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
        Dim intervalSec As Double
        Dim IntervalUnitsSec As Double
        Dim IntervalCount As UInt32 = 0
        Dim IntervalScale As Long
        IntervalScale = 0
        IntervalUnitsSec = 0
        ' Read the update interval value of the base function and interpret it.
        ' -------------------------------------------------------------------
        IntervalCount = DUT.ReadUnsigned(Me.Reg("UPDT_INTERVAL"))
        ' Only the two low bits select the time base, so the Select below always takes one of
        ' cases 0 to 3. Example: UPDT_INTERVAL 4000 with scale 1 gives 4000 * 0.488e-3 = 1.952 s.
        IntervalScale = DUT.ReadUnsigned(Me.Reg("INTERVAL_SCL")) And 3
        Select Case IntervalScale
            Case 0
                IntervalUnitsSec = 0.03052e-3
            Case 1
                IntervalUnitsSec = 0.488e-3
            Case 2
                IntervalUnitsSec = 0.0078125
            Case 3
                IntervalUnitsSec = 1.0000
            Case Else
                MsgBox("INTERVAL_SCL = " & IntervalScale.ToString & " Unexpected value", MsgBoxStyle.Exclamation)
        End Select
        intervalSec = IntervalCount * IntervalUnitsSec
        _upDateIntervalSec = intervalSec
        Return intervalSec
    End Function

    Public Property axisSelected() As iVIBEcontrol.axis Implements iVIBEcontrol.axisSelected
        Get
            Return _axisSelected
        End Get
        Set(ByVal value As iVIBEcontrol.axis)
            _axisSelected = value
        End Set
    End Property

    Public Property Sensor() As iVIBEcontrol.SensorClass() Implements iVIBEcontrol.Sensor
        Get
            Return _sensor
        End Get
        Set(ByVal value As iVIBEcontrol.SensorClass())
            _sensor = value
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


    Public Property statusCode() As Integer Implements iVIBEcontrol.statusCode
        Get
            Return _statusCode
        End Get
        Set(ByVal value As Integer)
            _statusCode = value
        End Set
    End Property

    Public Property sensorSelected() As Integer Implements iVIBEcontrol.sensorSelected
        Get
            Return _sensorSelected
        End Get
        Set(ByVal value As Integer)
            ' Values outside 1 to 6 are ignored. Setting the current value again does nothing, so
            ' pages are only rewritten on a real change.
            If value > 0 And value < 7 And value <> _sensorSelected Then
                _sensorSelected = value 'set the base function
                'for each register in the collection that has a page value, set the page to the selected value.
                For Each register As RegClass In Me.Reg
                    ' Page 0 marks hub-level registers, which must keep addressing the hub
                    ' whichever node is selected.
                    If register.Page <> 0 Then
                        register.Page = Me.sensorSelected
                    End If
                Next
            End If
        End Set
    End Property
    Public Property SensorsOnNetwork() As iVIBEcontrol.SensorOnNetworkClass Implements iVIBEcontrol.SensorsOnNetwork
        Get
            Return _SensorsOnNetwork
        End Get
        Set(ByVal value As iVIBEcontrol.SensorOnNetworkClass)
            _SensorsOnNetwork = value
        End Set
    End Property
    Public Sub initializeDUT(ByVal prodNumber As Integer, ByRef Spi As AdisApi.iSensorSpi) Implements iVIBEcontrol.initializeDUT
        Dim id As UInt32 = Me.DUT.ReadUnsigned(Me.Reg("PROD_ID_16K"))   'Check the part number
        Dim rxd As UInt32 = 0
        Dim nodeID As Double = 0
        ' On a mismatch the method returns before the SPI clock, stall cycles or node list are
        ' changed.
        If id <> prodNumber Then
            'Wrong part number
            Dim message As String = ""
            message &= "The selected device number, " & prodNumber.ToString & ", does not match" & vbNewLine
            message &= "the PROD_ID register value, " & id.ToString & ", read from the device."
            message &= vbNewLine & vbNewLine & "Cannot complete DUT initialization."
            message &= vbNewLine & vbNewLine & "Please check your device selection."
            MsgBox(message, MsgBoxStyle.Critical)
            Exit Sub
        End If
        'We got here, set the special condition for this device
        Spi.SclkFrequency = 2000000      'Set the DUT clock frequency to 2MHz
        Spi.StallCycles = 80            'Set the SPI transfer gap to 25uS
        ' Set the nodeID values to not-active
        ' Reserve an object that tracks which sensor is 
        ' going to have data captures
        '-------------------------------------------------
        SensorsOnNetwork.ClearAllToNotActive()
        ' Bit n of this word marks node n as paired; bit 0 and bits above 6 are ignored. Example:
        ' &H12 has bits 1 and 4 set, so nodes 1 and 4 become active.
        rxd = Me.DUT.ReadUnsigned(Me.Reg("SCRATCH_D")) 'Use SCRATCH_OT16K register to save the NodeID in EEPROM.
        ' With no bits set, nothing is marked active and sensorSelected keeps its previous value.
        If rxd < 1 Then
            'EEPROM is erased (no sensors are associated with this DUT-185
        Else
            ' Counting down leaves the lowest active node selected after this loop, and the loop
            ' further down keeps it.
            For bitID As Integer = 6 To 1 Step -1
                nodeID = rxd And 2 ^ bitID
                If nodeID > 0 Then
                    SensorsOnNetwork.setActive(bitID)
                    Me.sensorSelected = bitID 'set the base function value of sensor selector to the first detected nodeID
                End If
            Next
        End If
        ' Set master sensor value to be included in the GPIO read that determine what sensor 
        ' is source of the data capture
        '------------------------------------------------
        Me.DUT.WriteUnsigned(Me.Reg("GPO_CTRL"), &H8)
        'Update the base function value of sensor selector to the first detected nodeID
        For bitID As Integer = 6 To 1 Step -1
            If SensorsOnNetwork.IsActive(bitID) Then Me.sensorSelected = bitID
        Next
    End Sub
    Public Sub SensorAdd(ByVal sID As Integer) Implements iVIBEcontrol.SensorAdd
        Dim Cancel As Boolean = False
        Dim nextMsg As New FormMessage
        ' The buffer clear is sent before the node number is placed in COMMAND_DATA_BUF.
        ' TestSensor then reads SENS_ID only after the message has run.
        Me.DUT.WriteInteger(Me.Reg("COMMAND_16K"), &H1) 'Set command to clear the sensor data buffer and reset the buffer pointer
        Thread.Sleep(1)
        Me.DUT.WriteInteger(Me.Reg("COMMAND_DATA_BUF"), sID) 'Select the sensor that we want to add to the network.
        Thread.Sleep(1)
        Me.DUT.WriteInteger(Me.Reg("COMMAND_16K"), &H2000) 'Send add sensor command
        nextMsg.ShowMessage("Setting up sensor #" & sID.ToString() & " on the  network.", 5)
        nextMsg.Close()
        'Test the sensor that we just added to be sure that it responded
        If Cancel = Me.TestSensor(sID) Then Exit Sub
    End Sub
    Public Sub SensorRemovePreserveID(ByVal sID As Integer) Implements iVIBEcontrol.SensorRemovePreserveID
        Dim nextMsg As New FormMessage
        'Select the sensor that we want to remove from the network.
        Me.DUT.WriteInteger(Me.Reg("COMMAND_DATA_BUF"), sID)
        Thread.Sleep(1)
        'Request that an attached sensor be removed from the active list
        Me.DUT.WriteInteger(Me.Reg("COMMAND_16K"), &H100)
        nextMsg.ShowMessage("Sensor #" & sID.ToString() & " removed from the network.", 1)
        nextMsg.Close()
        'Update the network sensor list
        Me.SensorsOnNetwork.setNotActive(sID)
    End Sub
    Public Sub SensorEraseNetID(ByVal sID As Integer) Implements iVIBEcontrol.SensorEraseNetID
        Dim nextMsg As New FormMessage
        ' Select the sensor
        '------------------
        Me.DUT.WriteInteger(Me.Reg("COMMAND_DATA_BUF"), sID)
        Thread.Sleep(1)
        'Send command
        '-------------
        Me.DUT.WriteInteger(Me.Reg("COMMAND_16K"), &H8000)
        'Splash message  for 1 seconds 
        nextMsg.ShowMessage("Sensor #" & sID.ToString() & " network ID erased", 1)
        nextMsg.Close()
        'Update the network sensor list
        Me.SensorsOnNetwork.setNotActive(sID)
    End Sub
    Public Sub SensorDetectAll() Implements iVIBEcontrol.SensorDetectAll
        Dim nextNodeId As Integer = 0
        Dim savedNodeId As Integer = Me.sensorSelected
        'Before auto  detecting sensors remove all previously detected sensors
        ' if they still are online.
        Me.ClearActiveSensors()
        For nextNodeId = 1 To 6
            'Select the node on the list-9.  Only one sensor can be  selected at a time(just  like today)
            Me.DUT.WriteInteger(Me.Reg("COMMAND_DATA_BUF"), nextNodeId)
            Thread.Sleep(1)
            'Send add sensor command
            Me.DUT.WriteInteger(Me.Reg("COMMAND_16K"), &H2000)
            Dim nextMsg As New FormMessage
            nextMsg.ShowMessage("Looking for sensor #" & nextNodeId.ToString() & " on the  network.", 3)
            nextMsg.Close()
            Thread.Sleep(1)
            Me.TestSensor(nextNodeId, False)
        Next
        Me.sensorSelected = savedNodeId
    End Sub

    Public Function TestSensor(ByVal sID As Integer, Optional ByVal showNoSensorMsg As Boolean = True) As Boolean
        Dim inputData As UInt32
        Dim sensorIdRaw As Integer
        Dim isSensorPresent As Boolean = False
        Dim msg As String
        sensorIdRaw = 0
        Dim savedNodeId As Integer = Me.sensorSelected
        Me.sensorSelected = sID                 'Select the sensor to be tested
        sensorIdRaw = Me.DUT.ReadUnsigned(Me.Reg("SENS_ID")) 'Read the sensor ID for the selected sensor
        ' A present node answers SENS_ID with &HACC0 plus its node number; for node 3 the expected
        ' value is &HACC3.
        inputData = &HACC0                      'Compute the return sensor ID mask
        inputData = inputData + sID
        If sensorIdRaw = inputData Then     'The  sensor is attached to the network.
            isSensorPresent = True
            Me.SensorsOnNetwork.setActive(sID)
        Else                                'The returned data shows that the sensor is not attached to the network
            isSensorPresent = False
            Me.SensorsOnNetwork.setNotActive(sID)
        End If
        ' On success sensorSelected stays on the tested node. It is restored only on the failure
        ' path with messages shown. With showNoSensorMsg False it stays on sID either way, so
        ' callers such as SensorDetectAll restore it themselves.
        If showNoSensorMsg Then
            'Advise the user that we have added this sensor to the network
            If isSensorPresent Then
                msg = "Sensor # ( " & sID.ToString & " ) was added to the network"
                MsgBox(msg, MsgBoxStyle.Information)
            Else
                msg = "Sensor # ( " & sID.ToString & " ) was NOT added to the network"
                MsgBox(msg, MsgBoxStyle.Critical)
                Me.sensorSelected = savedNodeId
            End If
        End If
        Return isSensorPresent
    End Function
    Public Sub ClearActiveSensors()
        Dim savedNodeId As Integer = Me.sensorSelected
        For nextNodeId As Integer = 1 To 6
            If Me.SensorsOnNetwork.IsActive(nextNodeId) Then
                ' Selecting first pages the registers to the node being removed.
                Me.sensorSelected = nextNodeId     'Select the sensor that is active
                SensorRemovePreserveID(nextNodeId)  'Remove the sensor
            End If
        Next
        ' All flags are cleared afterwards, including any node whose removal did not take effect.
        Me.SensorsOnNetwork.ClearAllToNotActive()
        Me.sensorSelected = savedNodeId
    End Sub


    Public Function AlarmStatusRead() As List(Of UInt32) Implements iVIBEcontrol.AlarmStatusRead
        Dim ALM_X_Value As UInt32 = 0
        Dim ALM_Y_Value As UInt32 = 0
        Dim ReturnValues As New List(Of UInt32)
        ' supports new DIO interface
        '--------------------------------------
        ALM_X_Value = Me.DUT.ReadUnsigned(Me.Reg("ALM_X_STAT"))
        Thread.Sleep(1)
        ALM_Y_Value = Me.DUT.ReadUnsigned(Me.Reg("ALM_Y_STAT"))
        ' The list is always X status first, then Y.
        ReturnValues.Add(ALM_X_Value)
        ReturnValues.Add(ALM_Y_Value)
        Return ReturnValues
    End Function
    Public Property recInfo() As iVIBEcontrol.RecInfoClass Implements iVIBEcontrol.recInfo
        Get
            Return _recinfo
        End Get
        Set(ByVal value As iVIBEcontrol.RecInfoClass)
            _recinfo = value
        End Set
    End Property
    Public Sub RecInfo_Decode(ByVal Info1 As UInt32, ByVal Info2 As UInt32) Implements iVIBEcontrol.RecInfo_Decode
        Dim msk As Double = &HC000
        ' Bits 15:14 of Info1 give the sample-rate option (0 to 3). The mask isolates the top two
        ' bits, so dividing by 16384 gives a whole number.
        recInfo.sampleRateOpt = (Info1 And msk) / 16384
        msk = &HC00
        ' Bits 11:10 give the range code. Example: Info1 = &H4800 gives sampleRateOpt 1 and code
        ' 2, so RangeG = 5.
        Select Case (Info1 And msk) / 1024
            Case 0  '00 = 20g 
                recInfo.RangeG = 20
            Case 1  '01 = 10g
                recInfo.RangeG = 10
            Case 2  '10 = 5g
                recInfo.RangeG = 5
            Case 3  '11 = 1g
                recInfo.RangeG = 1
        End Select
        msk = &HF
        ' AvgCnt is the low four bits of Info2. Fmax halves for each count: &H2800 is 10240, so
        ' AvgCnt 2 gives Fmax 2560.
        recInfo.AvgCnt = Info2 And msk
        Dim temp As Single = &H2800
        recInfo.Fmax = temp / 2 ^ recInfo.AvgCnt
        'END: Decode Info1-------------
    End Sub
    Public Function AlarmsReadAll() As AlarmsClass.LsbValuesArray() Implements iVIBEcontrol.AlarmsReadAll
        Dim aLsbs(3) As AlarmsClass.LsbValuesArray

        'Allocate memory for value containers---------------
        aLsbs(0) = New AlarmsClass.LsbValuesArray
        aLsbs(1) = New AlarmsClass.LsbValuesArray
        aLsbs(2) = New AlarmsClass.LsbValuesArray
        aLsbs(3) = New AlarmsClass.LsbValuesArray


        ' ---------------------------
        ' Select the sensor
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_DATA_BUF"), Me.sensorSelected)
        Thread.Sleep(1)
        'REQUEST SERVICE to verify
        'That the data registers are updated
        '---------------------------------
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H800)
        'Time to completing updateing alarm values 
        Thread.Sleep(220)
        For sro As Integer = 0 To 3
            aLsbs(sro) = Me.AlarmsReadSRO(sro)
        Next

        Return aLsbs
    End Function
    Public Function AlarmsReadSRO(ByVal SROpt As Integer) As AlarmsClass.LsbValuesArray Implements iVIBEcontrol.AlarmsReadSRO
        Dim Spnt As UInt32 = 0
        Dim index As UInt32
        Dim frequencyLow As UInt32
        Dim sampleBundleLsbV As AlarmsClass.LsbValuesArray
        Dim AlarmPtrWord As UInt32 = 0
        index = 0
        frequencyLow = 0
        sampleBundleLsbV = New AlarmsClass.LsbValuesArray
        ' Only entries 1 to 6 are filled; element 0 of each array in the returned bundle is left
        ' as the constructor set it.
        For index = 1 To 6
            'Select a alarm data pointer has it value set to S-Register Option plus the index value
            AlarmPtrWord = SROpt * 2 ^ 8
            ' The pointer carries the option in the high byte and the entry number (1 to 6) in the
            ' low byte. Option 2, entry 5 gives &H205.
            Spnt = AlarmPtrWord Or index
            DUT.WriteUnsigned(Me.Reg("ALM_PNTR"), Spnt)
            Thread.Sleep(1)
            ' Read the buffered data from the master sensor only once.
            '  To buffer up data, request the transfer:  COMMAND_S[12] = 1
            '-------------------------------------------------------------
            Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H4000)
            Thread.Sleep(10)
            frequencyLow = DUT.ReadUnsigned(Me.Reg("ALM_F_LOW"))
            sampleBundleLsbV.frequencyLow(index) = frequencyLow
            sampleBundleLsbV.frequencyHigh(index) = DUT.ReadUnsigned(Me.Reg("ALM_F_HIGH"))
            sampleBundleLsbV.X1(index) = DUT.ReadUnsigned(Me.Reg("ALM_X_MAG1"))
            sampleBundleLsbV.X2(index) = DUT.ReadUnsigned(Me.Reg("ALM_X_MAG2"))
            sampleBundleLsbV.Y1(index) = DUT.ReadUnsigned(Me.Reg("ALM_Y_MAG1"))
            sampleBundleLsbV.Y2(index) = DUT.ReadUnsigned(Me.Reg("ALM_Y_MAG2"))
            Thread.Sleep(1)
            Me.DUT.WriteUnsigned(Me.Reg("UPDT_FLAG"), 0) ' clear the flag registers so that they can be updated.
        Next
        Return sampleBundleLsbV

    End Function
    Public Sub AlarmsWrite(ByVal aLsbs() As AlarmsClass.LsbValuesArray) Implements iVIBEcontrol.AlarmsWrite
        Dim Spnt As UInt32
        Dim index As Integer
        Spnt = 0
        Dim AlarmPtrWord As UInt32 = 0
        index = 0
        Dim sro As Integer = 0
        ' aLsbs must have elements 0 to 3, each with arrays indexed up to 6. A shorter array
        ' throws partway through, after some entries are already written.
        For sro = 0 To 3
            For index = 1 To 6
                'Select an alarm data pointer so the it's value is set to the index value
                AlarmPtrWord = sro * 2 ^ 8
                Spnt = AlarmPtrWord Or index
                DUT.WriteUnsigned(Me.Reg("ALM_PNTR"), Spnt)
                Thread.Sleep(1)
                DUT.WriteUnsigned(Me.Reg("ALM_F_LOW"), aLsbs(sro).frequencyLow(index))
                DUT.WriteUnsigned(Me.Reg("ALM_F_HIGH"), aLsbs(sro).frequencyHigh(index))
                DUT.WriteUnsigned(Me.Reg("ALM_X_MAG1"), aLsbs(sro).X1(index))
                DUT.WriteUnsigned(Me.Reg("ALM_X_MAG2"), aLsbs(sro).X2(index))
                DUT.WriteUnsigned(Me.Reg("ALM_Y_MAG1"), aLsbs(sro).Y1(index))
                DUT.WriteUnsigned(Me.Reg("ALM_Y_MAG2"), aLsbs(sro).Y2(index))
                ' Each pointer entry is committed with COMMAND_S &H1000 after its six values. The
                ' whole table is written before the hub &H400 command and the flash step.
                DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H1000)
                Thread.Sleep(1)
            Next
        Next

        'Transfer the updated values to flash memory
        '---------------------------------------------
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_DATA_BUF"), Me.sensorSelected)
        Thread.Sleep(1)
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H400)
        Thread.Sleep(1)
        Me.FlashSensor()

    End Sub
    Public Sub FlashSensor()
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_DATA_BUF"), Me.sensorSelected)
        Thread.Sleep(1)
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H1000)
        Thread.Sleep(1)
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H2)
        ' 100 ms after the hub &H2 command before anything else is sent.
        Thread.Sleep(100)
    End Sub


    Public Sub RecInfo_Read() Implements iVIBEcontrol.RecInfo_Read
        Dim Info1 As UInt32 = Me.DUT.ReadUnsigned(Me.Reg("REC_INFO1"))
        Thread.Sleep(1)
        Dim Info2 As UInt32 = Me.DUT.ReadUnsigned(Me.Reg("REC_INFO2"))
        Me.RecInfo_Decode(Info1, Info2)
    End Sub
    Public Overridable Function readSelectedAxis(ByVal reglist As IEnumerable(Of RegMapClasses.RegClass), ByVal nSamples As UInt32) As Double() Implements iVIBEcontrol.readSelectedAxis
        Dim data() As Double = {}
        data = DUT.ReadScaledValue(reglist, nSamples)
        Return data
    End Function

    Public Sub RecordControl_Read() Implements iVIBEcontrol.RecordControl_Read
        Dim mode As UInt32 = Me.DUT.ReadUnsigned(Me.Reg("REC_CTRL1"))
        Select Case mode And &H3
            Case 0 'manualFFT
                _recordMode = iVIBEcontrol.CapMode.manualFFT
            Case 1 'automaticFFT
                _recordMode = iVIBEcontrol.CapMode.AutomaticFFT
            Case 2 'manualTimeDomain
                _recordMode = iVIBEcontrol.CapMode.manualTimeDomain
            Case 3 'realTimeDomain
                _recordMode = iVIBEcontrol.CapMode.realTimeDomain
        End Select

    End Sub
    Public Property RecordMode() As iVIBEcontrol.CapMode Implements iVIBEcontrol.RecordMode
        Get
            Return _recordMode
        End Get
        Set(ByVal Value As iVIBEcontrol.CapMode)

            ' The cached mode and BufferWidth change before the register write, so they are
            ' already updated if the write throws.
            _recordMode = Value
            Dim recCtrl1Byte As Int64
            'Read base function value for the selected sensor
            recCtrl1Byte = Me.DUT.ReadUnsigned(Me.Reg("REC_CTRL1"))
            'Mask out the mode setting
            Dim cmd As Int64 = recCtrl1Byte And &HFFFC

            Select Case Value
                Case iVIBEcontrol.CapMode.manualFFT
                    Me.BufferWidth = 256
                    cmd = cmd Or 0
                Case iVIBEcontrol.CapMode.AutomaticFFT
                    Me.BufferWidth = 256
                    cmd = cmd Or 1
                Case iVIBEcontrol.CapMode.manualTimeDomain
                    Me.BufferWidth = 512
                    cmd = cmd Or 2
                Case iVIBEcontrol.CapMode.realTimeDomain
                    ' BufferWidth sets how many samples ReadScaledBufferData reads per axis: 256
                    ' for FFT, 512 for manual time domain, 116 for real time.
                    Me.BufferWidth = 116
                    cmd = cmd Or 3
            End Select
            Me.DUT.WriteUnsigned(Me.Reg("REC_CTRL1"), cmd)
        End Set
    End Property
    Public Property BufferWidth() As Integer Implements iVIBEcontrol.BufferWidth

        Get
            Return _bufferWidth
        End Get
        Set(ByVal value As Integer)
            _bufferWidth = value
        End Set
    End Property
    Public Sub CheckUpDateInterval()
        Dim countsPerFrame As Integer
        Dim totalMsPerFrame As Single
        Dim timeBaseChoice As Integer = Me.DUT.ReadUnsigned(Me.Reg("INTERVAL_SCL")) 'Get the time base choice
        Dim msPerCount As Single = 0
        ' Same per-count steps as UpdateIntervalRead, but in milliseconds. INTERVAL_SCL is not
        ' masked here. Any value above 3 leaves msPerCount at 0, so the total is 0 and falls
        ' under the floor below.
        Select Case timeBaseChoice
            Case 0
                msPerCount = 0.03052
            Case 1
                msPerCount = 0.488
            Case 2
                msPerCount = 7.8125
            Case 3
                msPerCount = 1000
        End Select
        countsPerFrame = Me.DUT.ReadUnsigned(Me.Reg("UPDT_INTERVAL")) 'Get the number of counts-per-collection
        totalMsPerFrame = msPerCount * countsPerFrame
        'Correct user interface limitations
        If totalMsPerFrame < 1952 Then
            Me.DUT.WriteUnsigned(Me.Reg("INTERVAL_SCL"), 1) 'Set the chocie to 488 us per count
            Thread.Sleep(1)
            Me.DUT.WriteUnsigned(Me.Reg("UPDT_INTERVAL"), 4000)
            Thread.Sleep(1)
        End If
    End Sub
    Public Overridable Sub writeEscape() Implements iVIBEcontrol.writeEscape
        ' Sent only in AutomaticFFT mode; other modes write nothing.
        If Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
            Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H320) 'Selects the master node and write the base function value of  the command register.
        End If
    End Sub
    Public Function CancelOp() As Boolean Implements iVIBEcontrol.CancelOp
        Me.userCancel = True
        If Me.RecordMode = iVIBEcontrol.CapMode.realTimeDomain Then
            Me.RealTimeStop()
        End If
        If Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
            Me.AutomaticModeStopSelected()
        End If
        Return True
    End Function
    Public Function AutomaticModeStopSelected() As Boolean
        Dim noError As Boolean = True
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H800)
        Me.DUT.WriteUnsigned(Me.Reg("UPDT_FLAG"), 0)
        Return noError
    End Function
    Public Function AutomaticModeStopAll() As Boolean
        Dim savedNodeID As Integer
        Dim noError As Boolean = True
        savedNodeID = Me.sensorSelected
        ' Write command bit activity
        '-----------------------------------
        Try

            ' Only nodes marked active are stopped. An exception ends the loop early, but the
            ' previous selection is still restored.
            For i As Integer = 1 To 6
                If Me.SensorsOnNetwork.IsActive(i) Then
                    Me.sensorSelected = i
                    Thread.Sleep(1)
                    Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H800)
                    Thread.Sleep(1)
                    Me.DUT.WriteUnsigned(Me.Reg("UPDT_FLAG"), 0)
                End If
            Next
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation)
            noError = False
        End Try
        Me.sensorSelected = savedNodeID
        Return noError
    End Function
    Public Overridable Sub AquireBufData() Implements iVIBEcontrol.AquireBufData
        For i As Integer = 1 To 6
            Dim tmp(511) As Double
            Me.Sensor(i).dataX = tmp
            Dim tmp1(511) As Double
            Me.Sensor(i).dataY = tmp1
        Next

        ' 2048 is &H800, the same COMMAND_S value used elsewhere. All six nodes' data are first
        ' reset to 512 zeros.
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), 2048)
        Thread.Sleep(1)
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H2)
        Thread.Sleep(1)
    End Sub
    Public Sub RealTimeStop() Implements iVIBEcontrol.RealTimeStop
        ' waitForGPIO clears userCancel on entry, so this blocks until RDY completes a cycle or
        ' another cancel arrives. userCancel is then set and the stop command sent.
        Me.waitForGPIO()
        Me.userCancel = True
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H800)
    End Sub
    Public Function waitForCapture(Optional ByVal TwoLevels As Boolean = False) As Boolean Implements iVIBEcontrol.waitForCapture
        Dim isReady As Boolean = True
        isReady = Me.waitForGPIO()

        If Not isReady Then Return False
        ReadScaledBufferData(Me.sensorSelected)
        Return isReady
    End Function
    Public Function waitForNetCapture() As Boolean Implements iVIBEcontrol.waitForNetCapture
        Dim savedNodeID As Integer
        Dim isReady As Boolean = True
        isReady = Me.waitForGPIO()
        If isReady = False Then
            Thread.Sleep(1)
            Return False
        End If

        Me.StatusRead()         ' reads device status  and posts new data flags

        ' It's possible that all active sensors will have data in one capture event
        '---------------------------------------------------
        savedNodeID = Me.sensorSelected
        For i As Integer = 1 To 6
            ' Several nodes can be flagged by one ready event; each is selected and read in node
            ' order.
            If Me.SensorsOnNetwork.hasNewData(i) Then
                Me.sensorSelected = i
                Me.ReadScaledBufferData(i)
            End If
        Next
        Me.sensorSelected = savedNodeID
        Return isReady
    End Function

    Public Sub ReadBuffers() Implements iVIBEcontrol.ReadBuffers
        ReadScaledBufferData(Me.sensorSelected)
    End Sub

    Private Sub ReadScaledBufferData(ByVal sID As Integer)
        Dim tmp(255) As Double
        Dim scaleFactor As Double

        'Select this master sensor to send capture requests to.
        '---------------------------------------------------------------
        Me.sensorSelected = sID

        ' Read the buffered data from the master sensor only once.
        '  To buffer up data, request the transfer:  COMMAND_S1[12] = 1
        '-------------------------------------------------------------
        If Me.RecordMode = iVIBEcontrol.CapMode.manualFFT Or Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
            Me.Reg("X_BUF").IsTwosComp = False
            Me.Reg("Y_BUF").IsTwosComp = False
        End If
        ' The buffer pointer is reset before each axis; without it the Y read would start where
        ' the X read stopped.
        Me.DUT.WriteUnsigned(Me.Reg("BUF_PNTR"), 0)
        Thread.Sleep(1)
        tmp = Me.DUT.ReadScaledValue(Me.Reg("X_BUF"), CUInt(Me.BufferWidth))
        Dim data(tmp.Length - 1) As Double
        Me.Sensor(Me.sensorSelected).dataX = data
        Array.Copy(tmp, Me.Sensor(Me.sensorSelected).dataX, tmp.Length)
        Me.DUT.WriteUnsigned(Me.Reg("BUF_PNTR"), 0)
        Thread.Sleep(1)
        tmp = Me.DUT.ReadScaledValue(Me.Reg("Y_BUF"), CUInt(Me.BufferWidth))
        Dim data1(tmp.Length - 1) As Double
        Me.Sensor(Me.sensorSelected).dataY = data1
        Array.Copy(tmp, Me.Sensor(Me.sensorSelected).dataY, tmp.Length)

        ' Range is read after the buffers, from whichever node is selected at that point.
        Me.RecInfo_Read()
        scaleFactor = 1
        ' Divisors are relative to the 20 g range: 20 g uses 1, 10 g uses 2, 5 g uses 4, 1 g uses
        ' 20. An unknown range keeps 1.
        Select Case Me.recInfo.RangeG
            Case 20
                scaleFactor = 1
            Case 10
                scaleFactor = 2
            Case 5
                scaleFactor = 4
            Case 1
                scaleFactor = 20
            Case Else
                MsgBox("unknown Rec_Info1 code")
        End Select
        'FFT operation doubles the output.
        '---------------------------------
        If Me.RecordMode = iVIBEcontrol.CapMode.manualFFT Or Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT Then
            ' Example: 5 g in an FFT mode divides by 8, so a raw 800 becomes 100.
            scaleFactor = scaleFactor * 2
        End If
        ' Runs to BufferWidth - 1. If ReadScaledValue returns fewer samples than BufferWidth, this
        ' throws.
        For index As Integer = 0 To Me.BufferWidth - 1
            Me.Sensor(Me.sensorSelected).dataX(index) = Me.Sensor(Me.sensorSelected).dataX(index) / scaleFactor
            Me.Sensor(Me.sensorSelected).dataY(index) = Me.Sensor(Me.sensorSelected).dataY(index) / scaleFactor
        Next
        Me.Reg("X_BUF").IsTwosComp = True
        Me.Reg("Y_BUF").IsTwosComp = True


    End Sub
    Public Function waitForRealTimeData() As Boolean Implements iVIBEcontrol.waitForRealTimeData
        Dim isReady As Boolean = True
        isReady = Me.waitForGPIO()
        ' Read the buffered data from the master sensor only once.
        '-------------------------------------------------------------

        If Me.axisSelected = iVIBEcontrol.axis.x Then
            Me.Sensor(Me.sensorSelected).dataX = Me.DUT.ReadScaledValue(Me.Reg("X_BUF"), 116)
        Else
            Me.Sensor(Me.sensorSelected).dataY = Me.DUT.ReadScaledValue(Me.Reg("Y_BUF"), 116)
        End If

        Return isReady

    End Function
    Public Function waitForRealTimeDataREADYPIN() As Boolean Implements iVIBEcontrol.waitForRealTimeDataREADYPIN
        Return waitForRealTimeData()
    End Function
    Public Sub RealTimeSamplingInitialize() Implements iVIBEcontrol.RealTimeSamplingInitialize
        'Read base function value for the selected sensor
        Dim recCtrl As Long = Me.DUT.ReadUnsigned(Me.Reg("REC_CTRL1"))

        'Mask out the mode setting
        Dim cmd As Long = recCtrl And &HFFFC

        'set the mode for real-time
        cmd = cmd Or 3 'two LSBs == realTimeDomain
        Me.DUT.WriteUnsigned(Me.Reg("REC_CTRL1"), cmd)
        'enter command for real-time-mode
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H800)
        Thread.Sleep(1)
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H2) 'Trigger the acquistion

    End Sub

    Public Function waitForDR() As Boolean Implements iVIBEcontrol.waitForDR
        Dim regV As RegMapCollection
        Dim nextResult As Boolean = True
        regV = New RegMapCollection
        regV.Add(Me.Reg("SENS_ID"))
        'Configure the SPI interface DR function
        Me.BFspi.DrPolarity = False
        Me.BFspi.DrActive = True
        Try
            'Do a dummy read, the SPI interface will wait for the active DR taking place.
            Me.DUT.ReadUnsigned(regV, 1)
        Catch exc As Exception
            nextResult = False
            Thread.Sleep(1)
        End Try
        'Restore the SPI interface configuration.
        Me.BFspi.DrActive = False
        Return nextResult
    End Function
    Public Function waitForGPIO() As Boolean Implements iVIBEcontrol.waitForGPIO
        Dim statusIsOK As Boolean
        Dim nextResult As Boolean = True
        Dim rdyInput As gpioBit
        Dim gpioPtr As sdpApi1.Gpio = dConSdp.NewGpio(sdpApi1.SdpConnector.CONNECTOR_A)
        ' Pin 2 is first configured as an output on the connector, then reconfigured as an input
        ' through gpioBit before any read.
        gpioPtr.configOutput(2)
        rdyInput = New gpioBit(gpioPtr, 2)
        rdyInput.configInput()
        Dim globalIndex As Integer = 0
        statusIsOK = False
        ' userCancel is cleared on entry, so a cancel set before the call is discarded. Only a
        ' cancel set while the loops spin stops the wait.
        Me.userCancel = False
        'Read the RDY input while it stays active
        ' or until the user presses the Test stop button on the user interface.
        '---------------------------------------------
        Do
            If Me.userCancel = False Then statusIsOK = rdyInput.Read()
            globalIndex = globalIndex + 1
        Loop While statusIsOK = True And Me.userCancel = False
        'Automatically read  GPIO port for DR when in  auto mode
        '--------------------------------------------
        While statusIsOK = False And Me.userCancel = False
            If Me.userCancel = False Then statusIsOK = rdyInput.Read
            globalIndex = globalIndex + 1
        End While
        ' Returns True only when RDY went high with no cancel. The loops poll without sleeping,
        ' and globalIndex only counts polls.
        nextResult = statusIsOK
        If Me.userCancel Then nextResult = False
        Return nextResult
    End Function


    Public Function waitForGPIOSingle() As Boolean
        Dim statusIsOK As Boolean
        Dim nextResult As Boolean = True
        Dim rdyInput As gpioBit
        Dim gpioPtr As sdpApi1.Gpio = dConSdp.NewGpio(sdpApi1.SdpConnector.CONNECTOR_A)
        gpioPtr.configOutput(2)
        rdyInput = New gpioBit(gpioPtr, 2)
        rdyInput.configInput()
        Dim globalIndex As Integer = 0
        statusIsOK = False
        Me.userCancel = False
        'Read the RDY input until it goes active
        ' or the user presses the Test stop button on the user interface.
        '---------------------------------------------
        Do
            statusIsOK = rdyInput.Read()
            globalIndex = globalIndex + 1
        Loop While statusIsOK = False And Me.userCancel = False
        Thread.Sleep(170)
        If Me.userCancel Then nextResult = False
        Return nextResult
    End Function
    Public Function waitForGPIO2LevelsX() As Boolean
        Dim statusIsOK As Boolean
        Dim nextResult As Boolean = True
        Dim rdyInput As gpioBit
        Dim gpioPtr As sdpApi1.Gpio = dConSdp.NewGpio(sdpApi1.SdpConnector.CONNECTOR_A)
        gpioPtr.configOutput(2)
        rdyInput = New gpioBit(gpioPtr, 2)
        rdyInput.configInput()
        Dim globalIndex As Integer = 0
        statusIsOK = False
        Me.userCancel = False
        'Look for the data collection to start
        'Read the RDY input while it stays active
        ' or until the user presses the Test stop button on the user interface.
        '---------------------------------------------
        Do
            statusIsOK = rdyInput.Read()
            globalIndex = globalIndex + 1
        Loop While statusIsOK = True And Me.userCancel = False
        'Look for the data collection to stop
        '----------------------------------------------
        While statusIsOK = False And Me.userCancel = False
            statusIsOK = rdyInput.Read()
            globalIndex = globalIndex + 1
        End While
        ' The result is the last RDY level read, and False after a cancel.
        nextResult = statusIsOK
        If Me.userCancel Then nextResult = False

        Return nextResult
    End Function
    Public Sub StatusRead()
        ' reset the newdata flags
        '-------------------------------------------
        Me.SensorsOnNetwork.ClearAllToNotNewData()
        Dim statusValue As Integer = 0
        statusValue = Me.DUT.ReadUnsigned(Me.Reg("STATUS_16K")) 'Get the current device status'
        ' Status flags are cleared right after the read. A second StatusRead before the next
        ' capture sees none set.
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H10) ' Clear status flags
        Thread.Sleep(1)
        'Scan the status word for new data flags.   It's possible that
        ' multiple sensors are reporting new data when the READY signal
        ' goes active.   All sensors that report new data will have the
        ' flag set for each sensor.
        '-----------------------------------------------------------
        Dim NewDataMask As Single = &H3F00 'clear the status except for the new data flags.
        Dim isNewDataReady As Long = statusValue And NewDataMask
        'Post each sensor that has new data.
        '-------------------------------
        Dim index As Integer
        ' Bits 8 to 13 map to nodes 1 to 6. Example: status &H0500 has bits 8 and 10 set, marking
        ' nodes 1 and 3.
        For index = 8 To 13
            If (isNewDataReady And 2 ^ index) = 2 ^ index Then
                Me.SensorsOnNetwork.setNewData(index - 7)
            End If
        Next
        'For debug, use the bool below to see all values
        '-------------------------------------
        Dim x1 As Boolean = Me.SensorsOnNetwork.hasNewData(1)
        Dim x2 As Boolean = Me.SensorsOnNetwork.hasNewData(2)
        Dim x3 As Boolean = Me.SensorsOnNetwork.hasNewData(3)
        Dim x4 As Boolean = Me.SensorsOnNetwork.hasNewData(4)
        Dim x5 As Boolean = Me.SensorsOnNetwork.hasNewData(5)
        Dim x6 As Boolean = Me.SensorsOnNetwork.hasNewData(6)
    End Sub

    Public Sub PeriodicModeSet(ByVal upDateSec As Integer) Implements iVIBEcontrol.PeriodicModeSet
        Dim savedNodeID As Integer = Me.sensorSelected
        Dim secondsCount As Integer = 0
        secondsCount = upDateSec
        For index As Integer = 1 To 6
            If Me.SensorsOnNetwork.IsActive(index) Then
                Me.sensorSelected = index
                'Set the capture mode that applies to all sensors on the network
                '-----------------------------------------------------------------
                Me.RecordMode = iVIBEcontrol.CapMode.AutomaticFFT
                'Set the period counter  value ...then
                'Set the half_seconds flag and auto update
                '---------------------------------------------
                Me.DUT.WriteUnsigned(Me.Reg("UPDT_INTERVAL"), secondsCount)
                Me.DUT.WriteUnsigned(Me.Reg("INTERVAL_SCL"), &H3)
                'Send the signal to the master to start the  auto update process
                '-----------------------------------------------------------------
                Me.DUT.WriteUnsigned(Me.Reg("COMMAND_S"), &H800)
            End If
        Next
        Me.sensorSelected = savedNodeID
    End Sub

    Public Sub Trigger() Implements iVIBEcontrol.Trigger
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H2) 'Trigger the acquistion
    End Sub
    Public Function GetCalDate() As Integer Implements iVIBEcontrol.GetCalDate

        Dim mth, yr As Integer
        Dim data1() As UInt32
        data1 = Me.DUT.ReadUnsigned(New RegClass() {Me.Reg("DAY_MONTH"), Me.Reg("YEAR")})
        mth = bcd2dec(data1(0))
        yr = bcd2dec(data1(1))
        If ((mth < 0) Or (yr < 0)) Then
            Return -1
        Else
            ' Packs the decoded DAY_MONTH value above the four decoded YEAR digits; bcd2dec keeps
            ' YEAR below 10000, so the fields do not overlap. Returns -1 if either word has a
            ' nibble above 9.
            Return 10000 * mth + yr
        End If
    End Function
    Public Overridable Function SampleRateGet(Optional ByVal externalFrequency As Double = 0) As Double Implements iVIBEcontrol.SampleRateGet
        Dim fs As Double
        ' A positive externalFrequency is returned as is and SMPL_PRD is not read.
        If externalFrequency > 0 Then
            fs = externalFrequency
            Return fs
        End If
        ' The high byte of SMPL_PRD is the octave. Each step halves the rate: octave 3 gives 819.2
        ' / 8 = 102.4.
        Dim octSel As Double = (Me.DUT.ReadUnsigned(Me.Reg("SMPL_PRD")) And &HFF00) / 256
        fs = 819.2 / (2 ^ octSel)
        Return fs
    End Function
    Public Function GetDataLogText(ByVal delim As String) As List(Of String) Implements iVIBEcontrol.GetDataLogText
        Dim record1 As Integer
        Dim sTextline As New List(Of String)
        record1 = 0
        Dim reading As UInt32
        Dim sysFcn As String
        'Request all the capture information for this  capture event
        '----------------------------------------------
        If Me.RecordMode = iVIBEcontrol.CapMode.realTimeDomain Then
            ' Needs dataX or dataY of the selected node to hold at least 116 samples.
            For index1 As Integer = 0 To 115
                If Me.axisSelected = iVIBEcontrol.axis.x Then
                    sysFcn = Me.Sensor(Me.sensorSelected).dataX(index1).ToString
                Else
                    sysFcn = Me.Sensor(Me.sensorSelected).dataY(index1).ToString
                End If
                record1 = index1 + 1
                sTextline.Add(record1.ToString & delim & sysFcn.ToString)
            Next
        Else
            reading = Me.sensorSelected
            sTextline.Add("Sensor #" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("REC_INFO1"))
            sTextline.Add("REC_INFO1" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("REC_INFO2"))
            sTextline.Add("REC_INFO2" & delim & reading.ToString)
            ' The STATUS register is logged under the label DIAG_STAT.
            reading = Me.DUT.ReadUnsigned(Me.Reg("STATUS"))
            sTextline.Add("DIAG_STAT" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("ALM_X_STAT"))
            sTextline.Add("ALM_X_STAT" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("ALM_Y_STAT"))
            sTextline.Add("ALM_Y_STAT" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("ALM_X_PEAK"))
            sTextline.Add("ALM_X_PEAK" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("ALM_Y_PEAK"))
            sTextline.Add("ALM_Y_PEAK" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("ALM_X_FREQ"))
            sTextline.Add("ALM_X_FREQ" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("ALM_Y_FREQ"))
            sTextline.Add("ALM_Y_FREQ" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("TIME_STAMP_H"))
            sTextline.Add("TIME_STAMP_H" & delim & reading.ToString)
            reading = Me.DUT.ReadUnsigned(Me.Reg("TIME_STAMP_L"))
            sTextline.Add("TIME_STAMP_L" & delim & reading.ToString)
            'And now for the rest
            '-------------------
            sTextline.Add("Sample #" & delim & "X axis" & delim & "Y axis")
            ' dataY is indexed with dataX's length, so both must be at least that long.
            For n As Integer = 0 To Me.Sensor(Me.sensorSelected).dataX.Length - 1

                Dim xx As Double = Me.Sensor(Me.sensorSelected).dataX(n)
                Dim yy As Double = Me.Sensor(Me.sensorSelected).dataY(n)
                record1 = n + 1
                sTextline.Add(record1.ToString & delim & xx.ToString & delim & yy.ToString)
            Next

        End If
        Return sTextline
    End Function

    Public Function GetRevision() As Double Implements iVIBEcontrol.GetRevision
        Dim major As Integer
        major = Me.bcd2dec(Me.DUT.ReadUnsigned(Me.Reg("REV")))
        If (major < 0) Then
            Return -1.0
        Else
            ' Four BCD digits read as hundredths; a non-decimal nibble gives -1.0.
            Return (major / 100)
        End If
    End Function
    Public Overridable Function ProductNumberGet() As Integer Implements iVIBEcontrol.ProductNumberGet
        Dim nextProdVal As Integer
        nextProdVal = Me.DUT.ReadUnsigned(Me.Reg("PROD_ID_16K"))
        Return nextProdVal
    End Function
    Public Sub UpdateFlash() Implements iVIBEcontrol.UpdateFlash
        Me.DUT.WriteUnsigned(Me.Reg(flashReg), flashWord)
        ' flashReg, flashWord and flashDelay are protected so a subclass can use a different
        ' register, value or wait.
        Thread.Sleep(flashDelay)
    End Sub

    Public Function ReadEndurance() As UInt32 Implements iVIBEcontrol.ReadEndurance
        Dim errCount() As UInt32
        errCount = Me.DUT.ReadUnsigned(New RegClass() {Me.Reg("ENDURANCE_UPR"), Me.Reg("ENDURANCE_LWR")})
        ' UPR is the high 16 bits; UPR 2 and LWR 5 give 2 * 65536 + 5 = 131077.
        Return (errCount(0) << 16 Or errCount(1))
    End Function

    Public Overridable Sub SetupDataReady(ByVal dio As Integer, ByVal Enable As Boolean, ByVal Polarity As Boolean) Implements iVIBEcontrol.SetupDataReady
        Me.DUT.WriteUnsigned(Me.Reg("GPO"), &H8)
    End Sub

    Public Overridable Sub EnableExternalTrigger(ByVal enable As Boolean) Implements iVIBEcontrol.EnableExternalTrigger
    End Sub
    Public Sub ResetDut() Implements iVIBEcontrol.ResetDut
        Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H80)
    End Sub
    Public Sub writeCommand(ByVal cmdKey As String) Implements iVIBEcontrol.writeCommand
        Dim nextCmd As CommandClass = Nothing

        Try
            nextCmd = Me.cmdCollection(cmdKey)
            Dim nextReg As RegClass = Me.Reg(nextCmd.RegLabel)
            ' COMMAND_16K &H2 follows every command. If the lookup or WriteCommand throws, neither
            ' write happens and only a message is shown.
            Me.DUT.WriteCommand(nextReg, nextCmd)
            Me.DUT.WriteUnsigned(Me.Reg("COMMAND_16K"), &H2)
        Catch exc As Exception
            Dim nextMsg As String = vbNewLine & "writeCommand (" & cmdKey & ") was not executed."
            MsgBox(exc.Message & nextMsg, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Overridable Sub configGPIOdataReady() Implements iVIBEcontrol.configGPIOdataReady
    End Sub
    Public Function bcd2dec(ByVal word As UInt32) As Integer Implements iVIBEcontrol.bcd2dec
        Dim value As Integer
        Dim retVal As Integer
        value = 0
        Dim place As UInt32
        ' Only the low four nibbles are decoded, lowest first; higher bits are ignored. &H1234
        ' gives 1234, &H12A4 gives -1.
        For place = 0 To 3
            retVal = word And &HF
            If retVal > 9 Then Return -1
            value = value + retVal * CInt(10 ^ place)
            word = word >> 4
        Next
        Return value
    End Function
    Public Function dec2bcd(ByVal dec As Integer) As UInt16 Implements iVIBEcontrol.dec2bcd
        Dim word As UInt16 = 0, q As UInt16

        ' Inputs outside 0 to 9999 throw; 1234 gives &H1234.
        If dec < 0 Or dec > 9999 Then Throw New ArgumentException("Value passed to dec2bcd out of range. Valid range is 0<=dec<=9999")

        For j As Integer = 0 To 3
            q = Convert.ToUInt16(dec Mod 10)          'Get least significant digit using Modulo function.
            word = word Or (q << ((j * 4) And &HF))   'Shift digit into BCD word in correct location
            dec = dec \ 10                            'Divide by 10 so next LSD is now least significant digit.
        Next

        Return word

    End Function
    Protected Sub Delay(ByVal ms As Integer)
        Thread.Sleep(ms)
    End Sub
End Class
