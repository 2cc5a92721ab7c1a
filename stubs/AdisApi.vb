' Stand-in for the outside AdisApi library: the register interface over the SPI link and the
' board's settings. Written from this project's calls; adisRegInterface does its work on the
' device stand-in behind Spi (Spi.vb).

Namespace AdisApi

    Public Interface IRegInterface
        Sub Start()
        Sub Reset()
        Function ReadRegArray(addr As IEnumerable(Of UInteger), numCaptures As Integer) As UShort()
        Function ReadRegArray(addrData As IEnumerable(Of AddrDataPair), numCaptures As UInteger) As UShort()
        Function ReadRegArrayStream(addr As IEnumerable(Of UInteger), numCaptures As UInteger, numBuffers As UInteger) As UShort()
        Sub WriteRegWord(addr As UInteger, data As UInteger)
        Sub WriteRegByte(addr As UInteger, data As UInteger)
        Sub WriteRegByte(addr As IEnumerable(Of UInteger), data As IEnumerable(Of UInteger))
        Sub WriteRegByte(addrData As AddrDataPair)
        Sub WriteRegByte(addrData As IEnumerable(Of AddrDataPair))
        Function ReadRegByte(addr As UInteger) As Byte
        Function ReadRegWord(addr As UInteger) As UShort
        Sub StartStream(addr As IEnumerable(Of UInteger), numCaptures As UInteger)
        Function GetStreamDataPacketU16() As UShort()
        Sub StopStream()
    End Interface

    ''' <summary>One transfer: a byte written to address, or a read of it where data is Nothing.</summary>
    Public Class AddrDataPair
        Public Property address As UInteger
        Public Property data As UInteger?

        Public Sub New(address As UInteger, data As UInteger?)
            Me.address = address
            Me.data = data
        End Sub
    End Class

    Public Class adisRegInterface
        Implements IRegInterface

        Private ReadOnly spi As Spi
        Private stream As List(Of UInteger)
        Private streamCaptures As Integer

        Public Sub New(spi As Spi, resetPin As gpioBit)
            Me.spi = spi
        End Sub

        ''' <summary>The link to the stand-in is always open.</summary>
        Public Sub Start() Implements IRegInterface.Start
        End Sub

        Public Sub Reset() Implements IRegInterface.Reset
            spi.Clear()
        End Sub

        ''' <summary>Reads every address once per capture.</summary>
        Public Function ReadRegArray(addr As IEnumerable(Of UInteger), numCaptures As Integer) As UShort() Implements IRegInterface.ReadRegArray
            Dim words As New List(Of UShort)
            For capture As Integer = 1 To numCaptures
                For Each a In addr
                    words.Add(spi.ReadWord(a))
                Next
            Next
            Return words.ToArray()
        End Function

        ''' <summary>
        ''' Runs the list once per capture: writes its bytes, and reads where data is Nothing. Every
        ''' transfer returns a word: a read the word it read, a write the word it wrote into.
        ''' </summary>
        Public Function ReadRegArray(addrData As IEnumerable(Of AddrDataPair), numCaptures As UInteger) As UShort() Implements IRegInterface.ReadRegArray
            Dim words As New List(Of UShort)
            For capture As UInteger = 1 To numCaptures
                For Each pair In addrData
                    If pair.data Is Nothing Then
                        words.Add(spi.ReadWord(pair.address))
                    Else
                        spi.WriteByte(pair.address, pair.data)
                        words.Add(spi.Word(pair.address))
                    End If
                Next
            Next
            Return words.ToArray()
        End Function

        Public Function ReadRegArrayStream(addr As IEnumerable(Of UInteger), numCaptures As UInteger, numBuffers As UInteger) As UShort() Implements IRegInterface.ReadRegArrayStream
            Return ReadRegArray(addr, CInt(numCaptures * numBuffers))
        End Function

        Public Sub WriteRegWord(addr As UInteger, data As UInteger) Implements IRegInterface.WriteRegWord
            spi.WriteByte(addr, data And &HFFUI)
            spi.WriteByte(addr + 1UI, (data >> 8) And &HFFUI)
        End Sub

        Public Sub WriteRegByte(addr As UInteger, data As UInteger) Implements IRegInterface.WriteRegByte
            spi.WriteByte(addr, data)
        End Sub

        Public Sub WriteRegByte(addr As IEnumerable(Of UInteger), data As IEnumerable(Of UInteger)) Implements IRegInterface.WriteRegByte
            For index As Integer = 0 To addr.Count - 1
                spi.WriteByte(addr(index), data(index))
            Next
        End Sub

        Public Sub WriteRegByte(addrData As AddrDataPair) Implements IRegInterface.WriteRegByte
            spi.WriteByte(addrData.address, addrData.data)
        End Sub

        Public Sub WriteRegByte(addrData As IEnumerable(Of AddrDataPair)) Implements IRegInterface.WriteRegByte
            For Each pair In addrData
                WriteRegByte(pair)
            Next
        End Sub

        Public Function ReadRegByte(addr As UInteger) As Byte Implements IRegInterface.ReadRegByte
            Dim word As UShort = spi.ReadWord(addr)
            If addr Mod 2 = 0 Then Return word And &HFF
            Return word >> 8
        End Function

        Public Function ReadRegWord(addr As UInteger) As UShort Implements IRegInterface.ReadRegWord
            Return spi.ReadWord(addr)
        End Function

        Public Sub StartStream(addr As IEnumerable(Of UInteger), numCaptures As UInteger) Implements IRegInterface.StartStream
            stream = addr.ToList()
            streamCaptures = numCaptures
        End Sub

        ''' <summary>One packet: numCaptures passes over the stream's addresses.</summary>
        Public Function GetStreamDataPacketU16() As UShort() Implements IRegInterface.GetStreamDataPacketU16
            Return ReadRegArray(stream, streamCaptures)
        End Function

        Public Sub StopStream() Implements IRegInterface.StopStream
            stream = Nothing
        End Sub
    End Class

    ''' <summary>The evaluation board: hands out its GPIO ports.</summary>
    Public Class AdisBase
        ''' <summary>Holds the data-ready line high, as a sensor that never ends a capture does.</summary>
        Public Property ReadyHeld As Boolean

        Public Function NewGpio(connector As SdpConnector) As Gpio
            Return New Gpio(Me)
        End Function
    End Class

    Public Enum PortType
        J10
    End Enum

    Public Class PinObject
        Public Property Port As PortType
        Public Property Bit As UInteger
        Public Property Invert As Boolean
    End Class

    ''' <summary>The SPI settings of the board link.</summary>
    Public Class iSensorSpi
        Public Property SclkFrequency As Integer
        Public Property StallCycles As Integer
        Public Property DrPolarity As Boolean
        Public Property DrActive As Boolean
        Public Property ReadyPin As New PinObject
    End Class

End Namespace
