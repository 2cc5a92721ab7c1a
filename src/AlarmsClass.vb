''' <summary>
''' Alarm settings of a sensor.
''' </summary>
Public Class AlarmsClass

    ''' <summary>
    ''' The alarm table of one sample-rate option: entries 1 to 6 of each array, one per alarm
    ''' pointer; entry 0 is unused.
    ''' </summary>
    Public Class LsbValuesArray
        Public frequencyLow(6) As UInt32
        Public frequencyHigh(6) As UInt32
        Public X1(6) As UInt32
        Public X2(6) As UInt32
        Public Y1(6) As UInt32
        Public Y2(6) As UInt32
        Public Z1(6) As UInt32
        Public Z2(6) As UInt32
    End Class

End Class
