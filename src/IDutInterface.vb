''' <summary>
''' Register access to the device under test, as the device classes use it. ADuCInterface
''' implements it over an AdisApi.IRegInterface.
''' </summary>
Public Interface IDutInterface
    Sub Start()
    Sub Reset()
    ''' <summary>
    ''' A byte write keeps only the low 8 bits of data, and an odd addr lands in the high byte of
    ''' its 16-bit word. In ADuCInterface's tests, &amp;H1FF to &amp;H30 and then &amp;H11 to
    ''' &amp;H31 leave that word as &amp;H11FF.
    ''' </summary>
    Sub WriteRegByte(ByVal addr As UInteger, ByVal data As UInteger)
    Sub WriteRegByte(ByVal addr As IEnumerable(Of UInteger), ByVal data As IEnumerable(Of UInteger))

    ''' <summary>
    ''' ADuCInterface masks the raw value to ReadLen bits, sign-extends it when IsTwosComp, then
    ''' multiplies by Scale and subtracts Offset. A 12-bit &amp;HFFE is -2, so with Scale 0.5 and
    ''' Offset 1 it reads -2.0.
    ''' </summary>
    Function ReadScaledValue(ByVal reg As RegClass) As Double
    Function ReadScaledValue(ByVal regList As IEnumerable(Of RegClass)) As Double()
    Function ReadScaledValue(ByVal reg As RegClass, ByVal numCaptures As UInteger) As Double()
    Function ReadScaledValue(ByVal regList As IEnumerable(Of RegClass), ByVal numCaptures As UInteger) As Double()
    ''' <summary>
    ''' Values come capture by capture: numBuffers times numCaptures passes over the list, each pass
    ''' giving one value per register.
    ''' </summary>
    Function ReadScaledValue(ByVal reg As RegClass, ByVal numCaptures As UInteger, ByVal numBuffers As UInteger) As Double()
    Function ReadScaledValue(ByVal regList As IEnumerable(Of RegClass), ByVal numCaptures As UInteger, ByVal numBuffers As UInteger) As Double()

    Function ReadUnsigned(ByVal reg As RegClass) As UInt32
    Function ReadUnsigned(ByVal regList As IEnumerable(Of RegClass)) As UInt32()
    Function ReadUnsigned(ByVal reg As RegClass, ByVal numCaptures As UInteger) As UInt32()
    Function ReadUnsigned(ByVal regList As IEnumerable(Of RegClass), ByVal numCaptures As UInteger) As UInt32()
    Function ReadUnsigned(ByVal reg As RegClass, ByVal numCaptures As UInteger, ByVal numBuffers As UInteger) As UInt32()
    Function ReadUnsigned(ByVal regList As IEnumerable(Of RegClass), ByVal numCaptures As UInteger, ByVal numBuffers As UInteger) As UInt32()

    Sub WriteByte(ByVal reg As RegClass, ByVal index As UInteger, ByVal dat As UInteger)
    ''' <summary>
    ''' Clamped writes pin values to the register's limits, so 40000 into a signed 16-bit register
    ''' gives &amp;H7FFF. WriteInteger instead keeps only the low ReadLen bits, so 4097 into 12 bits
    ''' gives 1.
    ''' </summary>
    Sub WriteClampedInteger(ByVal reg As RegClass, ByVal dat As Integer)
    Sub WriteClampedInteger(ByVal regList As IEnumerable(Of RegClass), ByVal datList As IEnumerable(Of Integer))
    Sub WriteClampedInteger(ByVal regDatList As IEnumerable(Of RegDataI32))
    Sub WriteInteger(ByVal reg As RegClass, ByVal dat As Integer)
    Sub WriteScaledValue(ByVal reg As RegClass, ByVal value As Double)
    Sub WriteScaledValue(ByVal regList As IEnumerable(Of RegClass), ByVal valList As IEnumerable(Of Double))
    Sub WriteScaledValue(ByVal regDatList As IEnumerable(Of RegDataDbl))
    ''' <summary>
    ''' Value is written under Mask and the other bits are kept, so &amp;HF0 with Mask &amp;HF and
    ''' Value 5 becomes &amp;HF5.
    ''' </summary>
    Sub WriteCommand(ByVal map As RegMapCollection, ByVal cmd As CommandClass)
    Sub WriteCommand(ByVal reg As RegClass, ByVal cmd As CommandClass)
    Sub WriteUnsigned(ByVal reg As RegClass, ByVal dat As UInteger)
    Sub WriteUnsigned(ByVal regList As IEnumerable(Of RegClass), ByVal datList As IEnumerable(Of UInteger))
    Sub WriteUnsigned(ByVal regDat As RegDataU32)
    Sub WriteUnsigned(ByVal pairList As IEnumerable(Of RegDataU32))

    Sub StartStream(ByVal regList As IEnumerable(Of RegClass), ByVal numCaptures As UInteger)
    Function GetStreamDataPacketU16() As UInt16()
    Sub StopStream()
    ''' <summary>
    ''' Takes one word per register and two, low word first, for a four-byte one, so {&amp;HFFFF, 2,
    ''' 1} for a word and a long gives {&amp;HFFFF, &amp;H10002}. A word count that doesn't fit the
    ''' list throws.
    ''' </summary>
    Function ConvertReadDataToU32(ByVal regList As IEnumerable(Of RegClass), ByVal u16data As IEnumerable(Of UInt16)) As UInt32()
End Interface
