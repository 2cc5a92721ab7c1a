''' <summary>
''' What a host program calls on a device class (adis16000control, adis16223control,
''' adis16227control, adis16228control), whichever device it drives.
''' </summary>
Public Interface iVIBEcontrol

    ''' <summary>Record modes, in the order of the two mode bits of REC_CTRL.</summary>
    Enum CapMode
        ''' <summary>
        ''' manualFFT is 0, the value the example's "Record Mode Manual FFT" command writes under
        ''' Mask 3 of REC_CTRL1.
        ''' </summary>
        manualFFT
        AutomaticFFT
        manualTimeDomain
        realTimeDomain
    End Enum

    Enum axis
        x
        y
        z
    End Enum

    ''' <summary>The last data read from one sensor, one array per axis.</summary>
    Class SensorClass
        Public dataX As Double()
        Public dataY As Double()
        Public dataZ As Double()
    End Class

    ''' <summary>What the REC_INFO registers say of the last capture.</summary>
    Class RecInfoClass
        Public sampleRateOpt As Integer
        Public RangeG As Integer
        Public AvgCnt As Integer
        Public Fmax As Double
    End Class

    Class AlarmStatusClass
    End Class

    ''' <summary>Which nodes (1 to 6) are on the network, and which have new data.</summary>
    Class SensorOnNetworkClass
        ''' <summary>
        ''' Kept as sets, so marking a node twice is the same as once, unmarking an absent node does
        ''' nothing, and nothing limits a node number to 1 to 6.
        ''' </summary>
        Private ReadOnly active As New HashSet(Of Integer)
        ''' <summary>
        ''' Independent of active: setNotActive leaves a node's new-data mark, and each clear
        ''' empties only its own set.
        ''' </summary>
        Private ReadOnly newData As New HashSet(Of Integer)

        Public Sub setActive(ByVal node As Integer)
            active.Add(node)
        End Sub

        Public Sub setNotActive(ByVal node As Integer)
            active.Remove(node)
        End Sub

        Public Function IsActive(ByVal node As Integer) As Boolean
            Return active.Contains(node)
        End Function

        Public Sub ClearAllToNotActive()
            active.Clear()
        End Sub

        Public Sub setNewData(ByVal node As Integer)
            newData.Add(node)
        End Sub

        Public Function hasNewData(ByVal node As Integer) As Boolean
            Return newData.Contains(node)
        End Function

        Public Sub ClearAllToNotNewData()
            newData.Clear()
        End Sub
    End Class

    Property userCancel() As Boolean
    Property upDateIntervalSec() As Double
    Property statusCode() As Integer
    Property axisSelected() As axis
    Property Sensor() As SensorClass()
    Property dConSdp() As AdisApi.AdisBase
    Property AutoModeOne() As Boolean
    Property sensorSelected() As Integer
    Property SensorsOnNetwork() As SensorOnNetworkClass
    ''' <summary>
    ''' SPI settings of the board link, including the ready pin and the data-ready polarity and
    ''' enable.
    ''' </summary>
    Property BFspi() As AdisApi.iSensorSpi
    Property Alarms() As AlarmsClass
    Property recInfo() As RecInfoClass
    ''' <summary>
    ''' The example sets it after initializeDUT and before AquireBufData.
    ''' </summary>
    Property RecordMode() As CapMode
    Property BufferWidth() As Integer

    Function UpdateIntervalRead() As Double
    Sub PeriodicModeSet(ByVal upDateSec As Integer)
    Sub Trigger()
    Function waitForNetCapture() As Boolean
    Function waitForRealTimeData() As Boolean
    Function waitForRealTimeDataREADYPIN() As Boolean
    Function AlarmStatusRead() As List(Of UInt32)
    Function AlarmsReadAll() As AlarmsClass.LsbValuesArray()
    ''' <summary>
    ''' Returns the table of one sample-rate option; AlarmsReadAll returns one table per option, and
    ''' AlarmsWrite takes the same array shape.
    ''' </summary>
    Function AlarmsReadSRO(ByVal SROpt As Integer) As AlarmsClass.LsbValuesArray
    Sub AlarmsWrite(ByVal aLsbs() As AlarmsClass.LsbValuesArray)
    Sub RecInfo_Read()
    Sub RecInfo_Decode(ByVal Info1 As UInt32, ByVal Info2 As UInt32)
    Function readSelectedAxis(ByVal reglist As IEnumerable(Of RegClass), ByVal nSamples As UInt32) As Double()
    Sub RecordControl_Read()
    Sub writeEscape()
    Sub RealTimeSamplingInitialize()
    Function CancelOp() As Boolean
    Sub RealTimeStop()
    ''' <summary>
    ''' The example runs initializeDUT, sets RecordMode, then calls AquireBufData, waitForCapture
    ''' and GetDataLogText in that order to take and print one capture.
    ''' </summary>
    Sub AquireBufData()
    ''' <summary>
    ''' Spi is ByRef, so the implementation can replace the caller's iSensorSpi.
    ''' </summary>
    Sub initializeDUT(ByVal prodNumber As Integer, ByRef Spi As AdisApi.iSensorSpi)
    Function waitForCapture(Optional ByVal TwoLevels As Boolean = False) As Boolean
    Sub ReadBuffers()
    Function GetCalDate() As Integer
    Function SampleRateGet(Optional ByVal externalFrequency As Double = 0) As Double
    ''' <summary>
    ''' Each returned string is one output line, with its fields separated by delim; the example
    ''' passes vbTab and prints each line.
    ''' </summary>
    Function GetDataLogText(ByVal delim As String) As List(Of String)
    Function GetRevision() As Double
    Function ProductNumberGet() As Integer
    Sub UpdateFlash()
    Function ReadEndurance() As UInt32
    Sub SetupDataReady(ByVal dio As Integer, ByVal Enable As Boolean, ByVal Polarity As Boolean)
    Sub EnableExternalTrigger(ByVal enable As Boolean)
    Sub ResetDut()
    Sub writeCommand(ByVal cmdKey As String)
    Function waitForDR() As Boolean
    Function waitForGPIO() As Boolean
    Sub configGPIOdataReady()
    Sub SensorAdd(ByVal sNum As Integer)
    Sub SensorRemovePreserveID(ByVal sNum As Integer)
    Sub SensorEraseNetID(ByVal sNum As Integer)
    Sub SensorDetectAll()
    ''' <summary>
    ''' Packed-decimal conversions use four bits per decimal digit, so the UInt16 from dec2bcd holds
    ''' at most four digits.
    ''' </summary>
    Function bcd2dec(ByVal word As UInt32) As Integer
    Function dec2bcd(ByVal dec As Integer) As UInt16

End Interface
