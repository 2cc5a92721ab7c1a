' Carries register reads and writes for a device under test over an AdisApi.IRegInterface,
' converting between register descriptions (RegClass), raw bus words and scaled engineering
' values. Before each transfer, SelectDevice runs the optional SelectionRoutine with Selection, so
' one shared interface can be pointed at a chosen target. Reads turn a register list into an
' address list, fetch 16-bit words, join them into one UInt32 per register and capture, and can
' then scale those values. Writes first turn values into unsigned register contents and then split
' them into byte-wide address/data pairs, sent in a single WriteRegByte call. Embedded registers
' are reached indirectly: their AuxAddress is first written at Page and Page+1, and their data
' then moves through Address.
Imports sdpApi1
Imports RegMapClasses
Imports AdisApi


Public Class ADuCInterface
    Implements IDutInterface

    ''' <summary>
    ''' The register interface that every transfer goes through. Each constructor sets it.
    ''' </summary>
    Private adis As AdisApi.IRegInterface
    ''' <summary>
    ''' Milliseconds that Reset blocks after the hardware reset. Only Reset reads it, and nothing in
    ''' the class changes it.
    ''' </summary>
    Private resetDelay As Integer = 500
    Private spi As AdisApi.Spi
    ''' <summary>
    ''' Runs before every transfer with m_Selection as its argument. While it is Nothing,
    ''' SelectDevice does nothing and transfers go straight to adis.
    ''' </summary>
    Private m_SelectionRoutine As Action(Of UInteger) = Nothing
    ''' <summary>
    ''' The value handed to m_SelectionRoutine. It starts at 1.
    ''' </summary>
    Private m_Selection As UInteger = 1

    ''' <summary>
    ''' SelectDevice reads the field on every call, so a new routine takes effect on the next
    ''' transfer.
    ''' </summary>
    Public Property SelectionRoutine As Action(Of UInteger)
        Get
            Return m_SelectionRoutine
        End Get
        Set(value As Action(Of UInteger))
            m_SelectionRoutine = value
        End Set
    End Property

    ''' <summary>
    ''' Read again at each SelectDevice call, so changing it sends later transfers to another target
    ''' without building a new object.
    ''' </summary>
    Public Property Selection() As UInteger
        Get
            Return m_Selection
        End Get
        Set(value As UInteger)
            m_Selection = value
        End Set
    End Property


    <Obsolete("Please use New(adis As AdisApi.IRegInterface) instead")>
    Public Sub New(ByVal spi As Spi, ByVal resetPin As gpioBit, ByVal Reg As RegMapCollection)
        adis = New adisRegInterface(spi, resetPin)
    End Sub

    <Obsolete("Please use New(adis As AdisApi.IRegInterface) instead")>
    Public Sub New(ByVal adis As AdisApi.IRegInterface, ByVal Reg As RegMapCollection)
        Me.adis = adis
    End Sub

    ''' <summary>
    ''' No check is made here, so a Nothing adis only surfaces on the first transfer.
    ''' </summary>
    Public Sub New(ByVal adis As AdisApi.IRegInterface)
        Me.adis = adis
    End Sub

#Region "==========Communication Methods=========="
    ''' <summary>
    ''' The target is selected before adis.Start so that the start reaches the chosen device.
    ''' </summary>
    Public Sub Start() Implements IDutInterface.Start

        SelectDevice()

        adis.Start()

    End Sub


    ''' <summary>
    ''' Selects the target, resets it and then blocks the calling thread for resetDelay
    ''' milliseconds.
    ''' </summary>
    Public Sub Reset() Implements IDutInterface.Reset


        SelectDevice()

        adis.Reset()
        System.Threading.Thread.Sleep(resetDelay) 'Minimum 500ms necessary to reset Internal Flash.
    End Sub

    ''' <summary>
    ''' Reads one register numCaptures times. It returns raw words with no scaling.
    ''' </summary>
    Public Function ReadRegDataArray(reg As RegClass, numCaptures As Integer) As UInt16()
        Return ReadRegDataArray(New RegClass() {reg}, numCaptures)
    End Function

    Public Function ReadRegDataArray(regArray As IEnumerable(Of RegClass)) As UInt16()
        Return ReadRegDataArray(regArray, 1)
    End Function

    ''' <summary>
    ''' Reads raw 16-bit words by register address only. Embedded indirection and the joining of
    ''' 4-byte registers are not done here. Every register must share the Page of the first, for
    ''' example pages 0,0,3 throw on the third. The returned words come straight from ReadRegArray.
    ''' </summary>
    Public Function ReadRegDataArray(regArray As IEnumerable(Of RegClass), numCaptures As Integer) As UInt16()
        Dim RegAddresses(regArray.Count() - 1) As UInteger
        Dim Page As UInteger = regArray(0).Page

        For ii As Integer = 0 To regArray.Count - 1
            If regArray(ii).Page <> Page Then
                Throw New ArgumentException("regArray to be read may only contain registers in one page.")
            Else
                RegAddresses(ii) = regArray(ii).Address
            End If
        Next
        ' Selection happens after validation, so a mixed-page list throws before the bus is
        ' touched.
        SelectDevice()
        Return adis.ReadRegArray(RegAddresses, numCaptures)
    End Function

    ''' <summary>
    ''' One raw read through ReadReg: a byte for 1-byte registers, otherwise a word.
    ''' </summary>
    Public Function ReadRegData(reg As RegClass) As UInt16
        Return ReadReg(reg)
    End Function

    ''' <summary>
    ''' Adds each signed reading divided by Averages, so the result is the mean. Example: readings
    ''' -2 and 0 with Averages 2 give -1 + 0 = -1. When Averages is 0 the loop is skipped and the
    ''' result is 0.
    ''' </summary>
    Public Function ReadRegDataAverage(reg As RegClass, ByVal Averages As UInt32) As Double
        Dim holder As Int64
        Dim Average As Double = Nothing
        For index As UInt32 = 1 To Averages
            holder = ReadRegWord(reg)
            Average += holder / Averages
        Next
        Return Average
    End Function

    ''' <summary>
    ''' Scales each raw reading through ScaleRegData and then averages them, so offset and scale are
    ''' applied per sample. When Averages is 0 the result is 0.
    ''' </summary>
    Public Function ReadRegValue(ByVal reg As RegClass, ByVal Averages As UInteger) As Double
        Dim Data As UInteger
        Dim Average As Double = Nothing
        For index As Integer = 1 To Averages
            Data = ReadReg(reg)
            Average += ScaleRegData(reg, Data) / Averages
        Next
        Return Average
    End Function

    ''' <summary>
    ''' One raw read, scaled by ScaleRegData.
    ''' </summary>
    Public Function ReadRegValue(ByVal reg As RegClass) As Double
        Dim Data As Int64
        Data = ReadReg(reg)
        Return ScaleRegData(reg, Data)
    End Function

    ''' <summary>
    ''' Keeps the low ReadLen bits and sign-extends them when IsTwosComp is set. Example for ReadLen
    ''' 12 and data 0xFFE: Max 0x7FF, Neg 0x800, so the result is 0x7FE - 0x800 = -2. Unsigned, the
    ''' same data gives 0xFFE = 4094.
    ''' </summary>
    Public Function ReadRegWord(ByVal reg As RegClass) As Int64
        Dim Data, Max, Neg As Int64
        Data = ReadReg(reg)
        If reg.IsTwosComp Then
            ' Subtraction binds tighter than << in VB, so this shifts by ReadLen-1.
            Max = (1L << reg.ReadLen - 1) - 1
            Neg = (1L << reg.ReadLen - 1) And Data
            Data = Data And Max
            Data -= Neg
        Else
            Max = 2 ^ reg.ReadLen - 1
            Data = Data And Max
        End If
        Return Data
    End Function

    ''' <summary>
    ''' Turns an engineering value into raw counts by the inverse of ScaleRegData, then writes one
    ''' 16-bit word at Address with no embedded handling. Example: Scale 0.5, Offset 0, ReadLen 16
    ''' and Value -1 give raw -2, which is written as 0xFFFE.
    ''' </summary>
    Public Sub WriteRegValue(ByVal reg As RegClass, Value As Double)
        'Add offset and scale factors before 2's compliment calculations
        Value = (Value + reg.Offset) / reg.Scale

        Dim Data, Max, Min As Integer
        Max = 2 ^ reg.ReadLen / 2
        Min = -(2 ^ reg.ReadLen / 2 + 1)
        If reg.IsTwosComp Then
            ' Raw values inside the signed range are masked to ReadLen bits. CInt rounds halves to
            ' the even integer. Values outside the range are clamped: for ReadLen 16, raw 40000
            ' becomes 32767 and -40000 becomes -32768.
            If Value < 2 ^ reg.ReadLen / 2 And Value > -(2 ^ reg.ReadLen / 2 + 1) Then
                Data = CInt(Value) And CInt(2 ^ reg.ReadLen - 1)
            ElseIf Value > 0 Then
                Data = 2 ^ reg.ReadLen / 2 - 1 'Max positive value for bit-length
            Else
                Data = -(2 ^ reg.ReadLen / 2) 'Max negative number
            End If
        Else
            ' Unsigned registers take the raw value as it is. CUInt throws OverflowException for a
            ' negative value.
            Data = CUInt(Value)
        End If

        SelectDevice()
        adis.WriteRegWord(reg.Address, Data And UShort.MaxValue)
    End Sub

    ''' <summary>
    ''' Clamps data to the signed range of ReadLen whatever IsTwosComp says, then keeps the low 16
    ''' bits. Example for ReadLen 16: 40000 becomes 32767 and -2 becomes 0xFFFE.
    ''' </summary>
    Public Sub WriteRegWord(ByVal reg As RegClass, ByVal data As Integer)
        If data >= (2 ^ reg.ReadLen) / 2 Or data < -((2 ^ reg.ReadLen) / 2) Then
            If data > 0 Then
                data = 2 ^ reg.ReadLen / 2 - 1 'Max positive value for bit-length
            Else
                data = -(2 ^ reg.ReadLen / 2) 'Max negative number
            End If
        End If
        data = data And UShort.MaxValue 'USHORT_MAX = 0xFFFF
        SelectDevice()
        ' For embedded registers each byte write is preceded by the index write that picks which
        ' byte it lands in, so the order of these four steps matters.
        If reg.IsEmbedded Then
            Write_EmbMemAddr(reg, 0) 'Write 0 to EMB_MEM_ADDR[7:0]
            adis.WriteRegByte(reg.Address, data And Byte.MaxValue) 'Write Data[7:0] to DATA_MEMORY[7:0]
            Write_EmbMemAddr(reg, 1) 'Write 1 to EMB_MEM_ADDR[7:0]
            adis.WriteRegByte(reg.Address + 1, (data And &HFF00) >> 8) 'Write DATA[15:8] to DATA_MEMORY[15:8]
        Else
            adis.WriteRegWord(reg.Address, data)
        End If

    End Sub

    ''' <summary>
    ''' Writes AuxAddress+byteNum as one word at reg.Page. This is the location that
    ''' MakeReadAddressList and GetEmbeddedAddrDataPairs load one byte at a time.
    ''' </summary>
    Private Sub Write_EmbMemAddr(reg As RegClass, Optional byteNum As UInteger = 0)
        adis.WriteRegWord(reg.Page, reg.AuxAddress + byteNum)

    End Sub

    ''' <summary>
    ''' Selects the target and, for embedded registers, points the auxiliary address at byte 0. It
    ''' then reads one byte for 1-byte registers and one word from Address for all others.
    ''' </summary>
    Private Function ReadReg(ByVal reg As RegClass) As UInt16

        SelectDevice()
        If reg.IsEmbedded Then
            Write_EmbMemAddr(reg)
        End If
        If 1 = reg.NumBytes Then
            Return adis.ReadRegByte(reg.Address)
        Else
            'The following line does not work for 4-byte registers.

            Return adis.ReadRegWord(reg.Address)
        End If
    End Function

    ''' <summary>
    ''' Reads the even-aligned word that holds the byte. Example: address 0x13 reads the word at
    ''' 0x12 and returns its upper 8 bits, while 0x12 returns the lower 8.
    ''' </summary>
    Public Function ReadRegByte(ByVal reg As RegClass) As UInt16 'Reads one byte from a register. This works for both 1 and 2-byte registers.
        Dim temp As UInt16
        SelectDevice()
        If reg.Address Mod 2 = 0 Then
            temp = adis.ReadRegWord(reg.Address)
            Return (temp And &HFF)
        Else
            temp = adis.ReadRegWord(reg.Address - 1)
            Return temp >> 8
        End If
    End Function

    ''' <summary>
    ''' Unlike the RegClass overload, it writes data as given: no clamping, masking or embedded
    ''' steps.
    ''' </summary>
    Private Sub WriteRegWord(ByVal addr As Integer, ByVal data As UInteger)
        SelectDevice()
        adis.WriteRegWord(addr, data)
    End Sub

    ''' <summary>
    ''' Only the low 8 bits of data are sent.
    ''' </summary>
    Public Sub WriteRegByte(ByVal addr As UInteger, data As UInteger) Implements IDutInterface.WriteRegByte
        SelectDevice()
        adis.WriteRegByte(addr, data And &HFF)
    End Sub

    ''' <summary>
    ''' Both lists are passed through unchanged, with no masking.
    ''' </summary>
    Public Sub WriteRegByte(addr As IEnumerable(Of UInteger), data As IEnumerable(Of UInteger)) Implements IDutInterface.WriteRegByte
        SelectDevice()
        adis.WriteRegByte(addr, data)
    End Sub

    ''' <summary>
    ''' Same as the UInteger overload. Masking a negative Integer keeps its low byte, so -1 sends
    ''' 0xFF.
    ''' </summary>
    Public Sub WriteRegByte(addr As UInteger, data As Integer)
        SelectDevice()
        adis.WriteRegByte(addr, data And &HFF)
    End Sub


    ''' <summary>
    ''' Writes the low 8 bits to reg.Address only. Embedded indirection is not applied.
    ''' </summary>
    Public Sub WriteRegByte(ByVal reg As RegClass, data As UInteger)
        SelectDevice()
        adis.WriteRegByte(reg.Address, data And &HFF)
    End Sub

    Public Sub WriteRegByte(ByVal reg As RegClass, ByVal data As Integer)
        SelectDevice()
        adis.WriteRegByte(reg.Address, data And &HFF)
    End Sub

#End Region


#Region "==========Scaling Methods=========="

    ''' <summary>
    ''' Decodes the raw bits as an IEEE single or as a ReadLen-bit integer, then applies value*Scale
    ''' - Offset. Example: ReadLen 16 signed, Scale 0.1, Offset 0 and data 0xFFF6 give -10, so the
    ''' result is -1.0.
    ''' </summary>
    Public Function ScaleRegData(ByVal Reg As RegClass, ByVal Data As UInt32) As Double
        If Reg.IsFloat Then
            Return DecodeFloat(Data) * Reg.Scale - Reg.Offset
        Else
            Return DecodeTwosComp(Reg, Data) * Reg.Scale - Reg.Offset
        End If
    End Function

    ''' <summary>
    ''' Registers are cycled with ii Mod count, so uintData may hold several captures in register
    ''' order. Example: 2 registers and 6 values map to registers 0,1,0,1,0,1.
    ''' </summary>
    Public Function ScaleRegData(ByVal regList As IEnumerable(Of RegClass), uintData As IEnumerable(Of UInteger)) As Double()
        Dim Value(uintData.Count - 1) As Double

        For ii As Integer = 0 To uintData.Count - 1
            Value(ii) = ScaleRegData(regList(ii Mod regList.Count), uintData(ii))
        Next ii

        Return Value
    End Function

    ''' <summary>
    ''' Inverse of ScaleRegData. CLng rounds to the nearest integer and EncodeTwosComp wraps instead
    ''' of clamping. Example: Scale 0.1, Offset 0, ReadLen 16 and -1.0 give -10, so the result is
    ''' 0xFFF6.
    ''' </summary>
    Public Function UnscaleRegData(ByVal Reg As RegClass, ByVal Data As Double) As UInt32
        If Reg.IsFloat Then
            Return EncodeFloat(CSng((Data + Reg.Offset) / Reg.Scale))
        Else
            Return EncodeTwosComp(Reg, CLng((Data + Reg.Offset) / Reg.Scale))
        End If
    End Function

    ''' <summary>
    ''' Values pair with registers by index, with no cycling, so regList needs at least as many
    ''' entries as valList.
    ''' </summary>
    Public Function UnscaleRegData(ByVal regList As IEnumerable(Of RegClass), ByVal valList As IEnumerable(Of Double)) As UInt32()
        Dim Data(valList.Count - 1) As UInt32

        For ii As Integer = 0 To valList.Count - 1
            Data(ii) = UnscaleRegData(regList(ii), valList(ii))
        Next ii

        Return Data

    End Function

    ''' <summary>
    ''' Reads one capture of one register and returns its single scaled value.
    ''' </summary>
    Public Function ReadScaledValue(reg As RegClass) As Double Implements IDutInterface.ReadScaledValue
        Dim regList As New List(Of RegClass)
        regList.Add(reg)
        Return ReadScaledValue(regList)(0)
    End Function

    Public Function ReadScaledValue(regList As IEnumerable(Of RegClass)) As Double() Implements IDutInterface.ReadScaledValue
        Return ReadScaledValue(regList, 1)
    End Function

    Public Function ReadScaledValue(reg As RegClass, numCaptures As UInteger) As Double() Implements IDutInterface.ReadScaledValue
        Return ReadScaledValue(New RegClass() {reg}, numCaptures)
    End Function

    ''' <summary>
    ''' ReadUnsigned returns one UInt32 per register per capture, in register order within each
    ''' capture. Example: 3 registers and 4 captures give 12 values, scaled round-robin.
    ''' </summary>
    Public Function ReadScaledValue(regList As IEnumerable(Of RegClass), numCaptures As UInteger) As Double() Implements IDutInterface.ReadScaledValue
        Dim length As Integer = regList.Count * numCaptures
        Dim Value(length - 1) As Double
        Dim uintData As UInteger() = ReadUnsigned(regList, numCaptures)
        For ii As Integer = 0 To length - 1
            Value(ii) = ScaleRegData(regList(ii Mod regList.Count), uintData(ii))
        Next ii
        Return Value
    End Function

    Public Function ReadScaledValue(reg As RegClass, numCaptures As UInteger, numBuffers As UInteger) As Double() Implements IDutInterface.ReadScaledValue
        Return ReadScaledValue(New RegClass() {reg}, numCaptures, numBuffers)
    End Function

    ''' <summary>
    ''' Same as the capture overload, but through the streaming read, so the length also multiplies
    ''' by numBuffers. Example: 2 registers, 10 captures and 3 buffers give 60 values.
    ''' </summary>
    Public Function ReadScaledValue(regList As IEnumerable(Of RegClass), numCaptures As UInteger, numBuffers As UInteger) As Double() Implements IDutInterface.ReadScaledValue
        Dim length As Integer = regList.Count * numCaptures * numBuffers
        Dim Value(length - 1) As Double
        Dim uintData As UInteger() = ReadUnsigned(regList, numCaptures, numBuffers)
        For ii As Integer = 0 To length - 1
            Value(ii) = ScaleRegData(regList(ii Mod regList.Count), uintData(ii))
        Next ii
        Return Value
    End Function

#End Region


#Region "==========Command Helper Methods=========="
    ''' <summary>
    ''' One capture of one register. A 4-byte register comes back as a single joined UInt32.
    ''' </summary>
    Public Function ReadUnsigned(ByVal reg As RegClass) As UInt32 Implements IDutInterface.ReadUnsigned
        Dim regList As New List(Of RegClass)
        regList.Add(reg)
        Return ReadUnsigned(regList)(0)
    End Function

    ''' <summary>
    ''' Despite its name this is one capture of one register, returned as an array.
    ''' </summary>
    Public Function BurstReadUnsigned(ByVal reg As RegClass) As UInt32()
        Dim regList As New List(Of RegClass)
        regList.Add(reg)
        Return ReadUnsigned(regList)
    End Function
    Public Function ReadUnsigned(ByVal regList As IEnumerable(Of RegClass)) As UInt32() Implements IDutInterface.ReadUnsigned
        Return ReadUnsigned(regList, 1)
    End Function

    ''' <summary>
    ''' Builds the transfer list, including embedded address loads and the second word of 4-byte
    ''' registers, reads it numCaptures times and joins the received words per register. The number
    ''' of received words must be a whole multiple of SpiTransferCount(regList), or the conversion
    ''' throws.
    ''' </summary>
    Public Function ReadUnsigned(ByVal regList As IEnumerable(Of RegClass), numCaptures As UInteger) As UInt32() Implements IDutInterface.ReadUnsigned
        Dim txList As List(Of AddrDataPair) = MakeReadAddressList(regList)
        SelectDevice()
        Dim rxList() As UInt16 = adis.ReadRegArray(txList, numCaptures)
        Return ConvertReadDataToU32(regList, rxList)
    End Function

    ''' <summary>
    ''' The streaming path uses plain addresses only: all registers must share one page and embedded
    ''' registers get no address loads. The words are joined by ConvertReadDataToU32Stream.
    ''' </summary>
    Public Function ReadUnsigned(ByVal regList As IEnumerable(Of RegClass), numCaptures As UInteger, numBuffers As UInteger) As UInt32() Implements IDutInterface.ReadUnsigned
        Dim txList As List(Of UInteger) = MakeReadAddressListStream(regList)
        SelectDevice()
        Dim rxList() As UInt16 = adis.ReadRegArrayStream(txList, numCaptures, numBuffers)
        Return ConvertReadDataToU32Stream(regList, rxList)


    End Function

    Public Function ReadUnsigned(ByVal reg As RegClass, numCaptures As UInteger, numBuffers As UInteger) As UInt32() Implements IDutInterface.ReadUnsigned
        Return ReadUnsigned(New RegClass() {reg}, numCaptures, numBuffers)
    End Function

    Public Function ReadUnsigned(ByVal reg As RegClass, numCaptures As UInteger) As UInt32() Implements IDutInterface.ReadUnsigned
        Return ReadUnsigned(New RegClass() {reg}, numCaptures)
    End Function

    ''' <summary>
    ''' Checks run in order (Nothing, embedded, read-only) before any selection or transfer. Then
    ''' the low byte of dat goes to Address+index. index is not compared with NumBytes.
    ''' </summary>
    Public Sub WriteByte(reg As RegClass, index As UInteger, dat As UInteger) Implements IDutInterface.WriteByte
        If reg Is Nothing Then
            Throw New ArgumentNullException("reg must not be null.")
        End If
        If reg.IsEmbedded Then
            Throw New NotImplementedException("WriteByte does not support embedded registers.")
        End If
        If reg.WriteFlag = False Then
            Throw New Exception("Attempted to write a read only register.")
        End If
        SelectDevice()
        adis.WriteRegByte(GetAddrDataPair(reg, index, dat))
    End Sub

    ''' <summary>
    ''' Limits dat to the register's range before encoding. Example for ReadLen 8 signed: 200 is
    ''' written as 127 (0x7F).
    ''' </summary>
    Public Sub WriteClampedInteger(reg As RegClass, dat As Integer) Implements IDutInterface.WriteClampedInteger
        WriteUnsigned(reg, EncodeTwosCompClamped(reg, dat))
    End Sub

    ''' <summary>
    ''' Every register is encoded before any write, and all bytes go out in one WriteUnsigned batch.
    ''' Empty lists return without touching the bus.
    ''' </summary>
    Public Sub WriteClampedInteger(regList As IEnumerable(Of RegClass), datList As IEnumerable(Of Integer)) Implements IDutInterface.WriteClampedInteger
        Dim pairList As New List(Of RegDataU32)
        If regList Is Nothing Or datList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If regList.Count <> datList.Count Then
            Throw New ArgumentException("RegList and datList must be the same size.")
        End If
        If regList.Count = 0 Then
            Return
        End If

        For index As Integer = 0 To regList.Count - 1
            pairList.Add(New RegDataU32(regList(index), EncodeTwosCompClamped(regList(index), datList(index))))
        Next

        WriteUnsigned(pairList)
    End Sub

    ''' <summary>
    ''' Same as the list overload, with registers and values already paired.
    ''' </summary>
    Public Sub WriteClampedInteger(regDatList As IEnumerable(Of RegDataI32)) Implements IDutInterface.WriteClampedInteger
        Dim pairList As New List(Of RegDataU32)
        If regDatList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If regDatList.Count = 0 Then
            Return
        End If

        For Each pair In regDatList
            pairList.Add(New RegDataU32(pair.reg, EncodeTwosCompClamped(pair.reg, pair.dat)))
        Next

        WriteUnsigned(pairList)
    End Sub

    ''' <summary>
    ''' Wraps instead of clamping. Example for ReadLen 8: 300 becomes 300 And 0xFF = 44, where
    ''' WriteClampedInteger would give 127 for a signed register or 255 for an unsigned one.
    ''' </summary>
    Public Sub WriteInteger(reg As RegClass, dat As Integer) Implements IDutInterface.WriteInteger
        WriteUnsigned(reg, EncodeTwosComp(reg, dat))
    End Sub

    ''' <summary>
    ''' Encodes every value by wrapping, then sends all registers in one batch. Mismatched lengths
    ''' throw and empty lists do nothing.
    ''' </summary>
    Public Sub WriteInteger(regList As IEnumerable(Of RegClass), datList As IEnumerable(Of Integer))
        Dim pairList As New List(Of RegDataU32)
        If regList Is Nothing Or datList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If regList.Count <> datList.Count Then
            Throw New ArgumentException("RegList and datList must be the same size.")
        End If
        If regList.Count = 0 Then
            Return
        End If

        For index As Integer = 0 To regList.Count - 1
            pairList.Add(New RegDataU32(regList(index), EncodeTwosComp(regList(index), datList(index))))
        Next

        WriteUnsigned(pairList)
    End Sub

    ''' <summary>
    ''' Same as the list overload, with registers and values already paired.
    ''' </summary>
    Public Sub WriteInteger(regDatList As IEnumerable(Of RegDataI32))
        Dim pairList As New List(Of RegDataU32)
        If regDatList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If regDatList.Count = 0 Then
            Return
        End If

        For Each pair In regDatList
            pairList.Add(New RegDataU32(pair.reg, EncodeTwosComp(pair.reg, pair.dat)))
        Next

        WriteUnsigned(pairList)
    End Sub

    ''' <summary>
    ''' Unscales the value to raw register contents, then writes them with the usual read-only and
    ''' address checks.
    ''' </summary>
    Public Sub WriteScaledValue(ByVal Reg As RegClass, ByVal Value As Double) Implements IDutInterface.WriteScaledValue
        WriteUnsigned(Reg, UnscaleRegData(Reg, Value))
    End Sub

    ''' <summary>
    ''' Lengths are compared before anything is unscaled, so a mismatch throws without any transfer.
    ''' </summary>
    Public Sub WriteScaledValue(ByVal regList As IEnumerable(Of RegClass), ByVal valList As IEnumerable(Of Double)) Implements IDutInterface.WriteScaledValue
        If regList.Count <> valList.Count Then
            Throw New Exception("regList and valList must be same length.")
        End If

        WriteUnsigned(regList, UnscaleRegData(regList, valList))
    End Sub

    ''' <summary>
    ''' Private, but because it implements IDutInterface it can still be called through that
    ''' interface.
    ''' </summary>
    Private Sub WriteScaledValue(ByVal regDatList As IEnumerable(Of RegDataDbl)) Implements IDutInterface.WriteScaledValue
        Dim pairList As New List(Of RegDataU32)
        If regDatList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If regDatList.Count = 0 Then
            Return
        End If

        For Each pair In regDatList
            pairList.Add(New RegDataU32(pair.reg, UnscaleRegData(pair.reg, pair.dat)))
        Next

        WriteUnsigned(pairList)
    End Sub

    ''' <summary>
    ''' Finds the target register in map by cmd.RegLabel, then applies the command to it.
    ''' </summary>
    Public Sub WriteCommand(ByVal map As RegMapCollection, ByVal cmd As CommandClass) Implements IDutInterface.WriteCommand
        If map Is Nothing Then
            Throw New ArgumentNullException("map must not be null.")
        End If
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd must not be null.")
        End If
        WriteCommand(map.Item(cmd.RegLabel), cmd)
    End Sub


    ''' <summary>
    ''' When cmd.Mask covers every bit of the register, cmd.Value is written whole without a read.
    ''' Otherwise only the masked bits change by read-modify-write. Example: NumBytes 2, Mask
    ''' 0x0004, Value 0x0004 and a current value of 0x1201 give 0x1205.
    ''' </summary>
    Public Sub WriteCommand(ByVal reg As RegClass, ByVal cmd As CommandClass) Implements IDutInterface.WriteCommand
        Dim regmask, cmdData As UInteger
        If reg Is Nothing Then
            Throw New ArgumentNullException("reg must not be null.")
        End If
        If cmd Is Nothing Then
            Throw New ArgumentNullException("cmd must not be null.")
        End If

        ' Bits that exist in the register. Example: NumBytes 1 gives 0xFF, NumBytes 2 gives
        ' 0xFFFF and NumBytes 4 gives 0xFFFFFFFF.
        regmask = Not (ULong.MaxValue << reg.NumBytes * 8)

        If regmask = (cmd.Mask And regmask) Then
            WriteUnsigned(reg, cmd.Value)
        Else
            cmdData = ReadUnsigned(reg)
            cmdData = cmdData And Not cmd.Mask
            cmdData = cmdData Or (cmd.Mask And cmd.Value)
            WriteUnsigned(reg, cmdData)
        End If
        ' Delay is in milliseconds and blocks the calling thread after the write.
        If cmd.Delay > 0 Then
            System.Threading.Thread.Sleep(cmd.Delay)
        End If
    End Sub


    ''' <summary>
    ''' Checks that the register is writable, expands dat into byte pairs (or the embedded sequence)
    ''' and sends them in one call.
    ''' </summary>
    Public Sub WriteUnsigned(ByVal reg As RegClass, ByVal dat As UInteger) Implements IDutInterface.WriteUnsigned
        Dim txList As New List(Of AddrDataPair)

        If reg Is Nothing Then
            Throw New ArgumentNullException("reg must not be null.")
        End If

        If reg.WriteFlag = False Then
            Throw New Exception("Attempted to write a read only register.")
        End If
        txList.AddRange(GetEmbeddedAddrDataPairs(reg, dat))

        SelectDevice()
        adis.WriteRegByte(txList)

    End Sub

    ''' <summary>
    ''' Pairs registers and values by index and hands them to the batch writer, so all checks finish
    ''' before the bus is touched.
    ''' </summary>
    Public Sub WriteUnsigned(ByVal regList As IEnumerable(Of RegClass), ByVal datList As IEnumerable(Of UInteger)) Implements IDutInterface.WriteUnsigned
        Dim pairList As New List(Of RegDataU32)
        If regList Is Nothing Or datList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If regList.Count <> datList.Count Then
            Throw New ArgumentException("RegList and datList must be the same size.")
        End If
        If regList.Count = 0 Then
            Return
        End If

        For index As Integer = 0 To regList.Count - 1
            pairList.Add(New RegDataU32(regList(index), datList(index)))
        Next

        WriteUnsigned(pairList)
    End Sub

    ''' <summary>
    ''' Single-pair form of the batch writer.
    ''' </summary>
    Public Sub WriteUnsigned(ByVal regDat As RegDataU32) Implements IDutInterface.WriteUnsigned
        WriteUnsigned(New RegDataU32() {regDat})
    End Sub
    ''' <summary>
    ''' Every pair is validated and expanded before the target is selected. A read-only register
    ''' anywhere in the list therefore stops the whole batch, and bytes go out in list order.
    ''' </summary>
    Public Sub WriteUnsigned(ByVal pairList As IEnumerable(Of RegDataU32)) Implements IDutInterface.WriteUnsigned
        Dim txList As New List(Of AddrDataPair)

        If pairList Is Nothing Then
            Throw New ArgumentNullException("Parameters must not be null.")
        End If
        If pairList.Count = 0 Then
            Return
        End If

        For index As Integer = 0 To pairList.Count - 1
            If pairList(index).reg Is Nothing Then
                Throw New ArgumentNullException("reg must not be null.")
            End If

            If pairList(index).reg.WriteFlag = False Then
                Throw New Exception("Attempted to write a read only register.")
            End If

            txList.AddRange(GetEmbeddedAddrDataPairs(pairList(index).reg, pairList(index).dat))
        Next

        SelectDevice()
        adis.WriteRegByte(txList)

    End Sub


    ''' <summary>
    ''' Uses the same single-page, plain-address list as the streaming read. Raw words come back
    ''' through GetStreamDataPacketU16, with no joining or scaling here.
    ''' </summary>
    Public Sub StartStream(ByVal regList As IEnumerable(Of RegClass), numCaptures As UInteger) Implements IDutInterface.StartStream
        SelectDevice()
        Dim txList As List(Of UInteger) = MakeReadAddressListStream(regList)
        adis.StartStream(txList, numCaptures)

    End Sub

    ''' <summary>
    ''' No SelectDevice is done before fetching packets or stopping, so the target chosen at
    ''' StartStream is expected to still be selected.
    ''' </summary>
    Public Function GetStreamDataPacketU16() As UInt16() Implements IDutInterface.GetStreamDataPacketU16
        Return adis.GetStreamDataPacketU16()
    End Function

    ''' <summary>
    ''' Stops the stream on the interface without selecting a target first.
    ''' </summary>
    Public Sub StopStream() Implements IDutInterface.StopStream
        adis.StopStream()
    End Sub

#End Region


#Region "==========Helper Routines========="

    ''' <summary>
    ''' Walks the received words, picking the register with u32index Mod count, so captures repeat
    ''' the register order. A 4-byte register takes two words, low first. A 1-byte register takes
    ''' the half of its word that matches its address parity. Example: registers [2-byte, 4-byte]
    ''' and words [A, L, H] give [A, H&lt;&lt;16 Or L].
    ''' </summary>
    Private Function ConvertReadDataToU32Stream(ByVal regList As IEnumerable(Of RegClass), ByVal u16data As IEnumerable(Of UInt16)) As UInt32()
        Dim u32index As Integer = 0
        Dim u16index As Integer = 0
        Dim u32data(u16data.Count - 1) As UInt32

        ' The total word count must be a whole number of register-list transfers, so it is checked
        ' before any decoding.
        If (u16data.Count Mod RegMapExtensions.SpiTransferCount(regList) <> 0) Then
            Throw New Exception("u16data list size is not a multiple of the reglist data transfer size.")
        End If

        While u16index < u16data.Count
            Select Case regList(u32index Mod regList.Count).NumBytes
                Case 4
                    u32data(u32index) = CombineRegWords(u16data(u16index + 1), u16data(u16index))
                    u16index += 1
                Case 2
                    u32data(u32index) = u16data(u16index)
                Case 1
                    If regList(u32index Mod regList.Count).Address Mod 2 = 0 Then
                        u32data(u32index) = u16data(u16index) And &HFF
                    Else
                        u32data(u32index) = u16data(u16index) >> 8 And &HFF
                    End If
                Case Else
                    Throw New Exception("Numbytes must be 1, 2, or 4.")
            End Select
            u16index += 1
            u32index += 1
        End While

        ' The output is first sized to the word count, and 4-byte registers consume two words
        ' each, so fewer slots get filled.
        ReDim Preserve u32data(u32index - 1) ' trim out empty values added above
        Return u32data

    End Function


    ''' <summary>
    ''' Same walk as the stream version, except that a 2-byte embedded register consumes the six
    ''' words produced for it by MakeReadAddressList.
    ''' </summary>
    Private Function ConvertReadDataToU32(ByVal regList As IEnumerable(Of RegClass), ByVal u16data As IEnumerable(Of UInt16)) As UInt32() Implements IDutInterface.ConvertReadDataToU32
        Dim u32index As Integer = 0
        Dim u16index As Integer = 0
        Dim u32data(u16data.Count - 1) As UInt32

        If (u16data.Count Mod RegMapExtensions.SpiTransferCount(regList) <> 0) Then
            Throw New Exception("u16data list size is not a multiple of the reglist data transfer size.")
        End If

        While u16index < u16data.Count
            Select Case regList(u32index Mod regList.Count).NumBytes
                Case 4
                    u32data(u32index) = CombineRegWords(u16data(u16index + 1), u16data(u16index))
                    u16index += 1
                Case 2
                    If regList(u32index Mod regList.Count).IsEmbedded Then
                        ' An embedded two-byte register uses six received words, one per transfer
                        ' of its read sequence, and only the third is kept as its value.
                        u32data(u32index) = u16data(u16index + 2)
                        u16index += 5
                    Else
                        u32data(u32index) = u16data(u16index)
                    End If
                Case 1
                    If regList(u32index Mod regList.Count).Address Mod 2 = 0 Then
                        u32data(u32index) = u16data(u16index) And &HFF
                    Else
                        u32data(u32index) = (u16data(u16index) >> 8) And &HFF
                    End If
                Case Else
                    Throw New Exception("Numbytes must be 1, 2, or 4.")
            End Select
            u16index += 1
            u32index += 1
        End While

        ReDim Preserve u32data(u32index - 1) ' trim out empty values added above
        Return u32data
    End Function

    ''' <summary>
    ''' Emits one entry per received word. A 4-byte register gets Address and Address+2. An embedded
    ''' register gets two load-and-read groups, for AuxAddress and for AuxAddress+1. Example:
    ''' AuxAddress 0x01FF loads 0xFF and 0x01 first, then 0x00 and 0x02. Any non-readable register
    ''' throws before a transfer.
    ''' </summary>
    Private Shared Function MakeReadAddressList(ByVal regList As IEnumerable(Of RegClass)) As List(Of AddrDataPair)
        Dim txList As New List(Of AddrDataPair)
        For Each reg In regList
            If reg.ReadFlag = False Then
                Throw New Exception("Attempt made to read a non-readable register.")
            End If

            If reg.IsEmbedded Then
                txList.Add(New AddrDataPair(reg.Page, reg.AuxAddress And &HFF)) 'LSB of address
                txList.Add(New AddrDataPair(reg.Page + 1, (reg.AuxAddress >> 8) And &HFF)) 'MSB of address   
                txList.Add(New AddrDataPair(reg.Address, Nothing)) 'dummy for read command
                txList.Add(New AddrDataPair(reg.Page, (reg.AuxAddress + 1) And &HFF)) 'LSB of address
                txList.Add(New AddrDataPair(reg.Page + 1, ((reg.AuxAddress + 1) >> 8) And &HFF)) 'MSB of address   
                txList.Add(New AddrDataPair(reg.Address, Nothing)) 'dummy for read command
            Else
                txList.Add(New AddrDataPair(reg.Address, Nothing)) 'dummy for read command
                If reg.NumBytes = 4 Then
                    txList.Add(New AddrDataPair(reg.Address + 2, Nothing))
                End If
            End If

        Next
        Return txList
    End Function

    ''' <summary>
    ''' Plain addresses only: 4-byte registers add Address+2 and embedded registers get nothing
    ''' extra. Registers on a page other than the first one's throw.
    ''' </summary>
    Private Shared Function MakeReadAddressListStream(ByVal regList As IEnumerable(Of RegClass)) As List(Of UInteger)
        Dim txList As New List(Of UInteger)

        Dim reg As RegClass
        Dim firstPage = regList.First.Page

        For Each reg In regList
            If reg.Page <> firstPage Then
                Throw New ArgumentException("regArray to be read may only contain registers in one page.")
            End If
            If reg.NumBytes = 4 Then
                txList.Add(reg.Address)
                txList.Add(reg.Address + 2)
            Else
                txList.Add(reg.Address)
            End If
        Next

        Return txList

    End Function

    ''' <summary>
    ''' Example: HiWord 0x1234 and LoWord 0x5678 give 0x12345678. The callers pass 16-bit words, so
    ''' the halves never overlap.
    ''' </summary>
    Private Shared Function CombineRegWords(ByVal HiWord As UInt32, ByVal LoWord As UInt32) As UInt32
        HiWord = HiWord << 16
        Return HiWord Or LoWord
    End Function

    ''' <summary>
    ''' For ordinary registers it emits one byte per register byte, least significant first.
    ''' Example: NumBytes 2, Address 0x10 and dat 0xABCD give (0x10, 0xCD) and (0x11, 0xAB). For
    ''' embedded registers only the low 16 bits of dat are sent, each byte after its own address
    ''' load.
    ''' </summary>
    Private Shared Function GetEmbeddedAddrDataPairs(reg As RegClass, dat As UInteger) As List(Of AddrDataPair)
        Dim txList As New List(Of AddrDataPair)
        Dim byteNum As UInteger
        Dim maxByte As UInteger
        If reg.NumBytes <> 1 And reg.NumBytes <> 2 And reg.NumBytes <> 4 Then
            Throw New Exception("Invalid numBytes in reg. Must be 1, 2, or 4.")
        End If

        ' Odd addresses are refused for wider registers, so their bytes start on an even word
        ' boundary.
        If ((reg.NumBytes <> 1) And (reg.Address Mod 2 <> 0)) Then
            Throw New ArgumentException("Two and four byte registers must have an even address.")
        End If

        If reg.IsEmbedded Then
            txList.Add(New AddrDataPair(reg.Page, reg.AuxAddress And &HFF)) 'LSB of address
            txList.Add(New AddrDataPair(reg.Page + 1, (reg.AuxAddress >> 8) And &HFF)) 'MSB of address   
            txList.Add(New AddrDataPair(reg.Address, dat And &HFF))
            txList.Add(New AddrDataPair(reg.Page, (reg.AuxAddress + 1) And &HFF)) 'LSB of address
            txList.Add(New AddrDataPair(reg.Page + 1, ((reg.AuxAddress + 1) >> 8) And &HFF)) 'MSB of address   
            txList.Add(New AddrDataPair(reg.Address, dat >> 8 And &HFF))
        Else
            maxByte = reg.NumBytes - 1
            For byteNum = 0 To maxByte
                txList.Add(New AddrDataPair(reg.Address + byteNum, (dat >> (8 * byteNum)) And &HFF))
            Next
        End If
        Return txList
    End Function

    ''' <summary>
    ''' Called before transfers so that the current Selection routes them.
    ''' </summary>
    Private Sub SelectDevice()
        If m_SelectionRoutine IsNot Nothing Then
            m_SelectionRoutine.Invoke(m_Selection)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the low ReadLen bits of data and, where IsTwosComp is set, gives them a sign, as
    ''' ReadRegWord does. Example for ReadLen 12: 0xFFE gives -2, or 4094 when unsigned.
    ''' </summary>
    Private Shared Function DecodeTwosComp(ByVal reg As RegClass, ByVal data As UInt32) As Int64
        Dim value As Int64 = data And ((1L << reg.ReadLen) - 1)
        ' As in ReadRegWord, the shift count here is ReadLen-1. Values at or above half the range
        ' are moved down by 2^ReadLen.
        If reg.IsTwosComp And value >= (1L << reg.ReadLen - 1) Then
            value -= 1L << reg.ReadLen
        End If
        Return value
    End Function

    ''' <summary>
    ''' The low ReadLen bits of value. Example for ReadLen 16: -2 gives 0xFFFE.
    ''' </summary>
    Private Shared Function EncodeTwosComp(ByVal reg As RegClass, ByVal value As Int64) As UInt32
        ' For ReadLen up to 32 the masked value fits a UInt32, so CUInt cannot overflow.
        Return CUInt(value And ((1L << reg.ReadLen) - 1))
    End Function

    ''' <summary>
    ''' Like EncodeTwosComp, but value is first held inside the ReadLen range: -2^(ReadLen-1) to
    ''' 2^(ReadLen-1)-1 where IsTwosComp is set, 0 to 2^ReadLen-1 otherwise.
    ''' </summary>
    Private Shared Function EncodeTwosCompClamped(ByVal reg As RegClass, ByVal value As Int64) As UInt32
        ' Example for ReadLen 8 signed: 200 becomes 127 and -300 becomes -128, which encodes to
        ' 0x80.
        Dim max As Int64 = (1L << reg.ReadLen) - 1
        Dim min As Int64 = 0
        If reg.IsTwosComp Then
            max = (1L << reg.ReadLen - 1) - 1
            min = -(1L << reg.ReadLen - 1)
        End If
        Return EncodeTwosComp(reg, Math.Min(Math.Max(value, min), max))
    End Function

    ''' <summary>
    ''' The IEEE single whose 32 bits are data.
    ''' </summary>
    Private Shared Function DecodeFloat(ByVal data As UInt32) As Single
        ' GetBytes and ToSingle use the same machine byte order, so the 32 bits pass through
        ' unchanged.
        Return BitConverter.ToSingle(BitConverter.GetBytes(data), 0)
    End Function

    ''' <summary>
    ''' Inverse of DecodeFloat. Example: 1.0 gives 0x3F800000.
    ''' </summary>
    Private Shared Function EncodeFloat(ByVal value As Single) As UInt32
        Return BitConverter.ToUInt32(BitConverter.GetBytes(value), 0)
    End Function

    ''' <summary>
    ''' The write of dat to byte index of reg.
    ''' </summary>
    Private Shared Function GetAddrDataPair(ByVal reg As RegClass, ByVal index As UInteger, ByVal dat As UInteger) As AddrDataPair
        ' index is added to the byte address and dat is cut to its low 8 bits.
        Return New AddrDataPair(reg.Address + index, dat And &HFF)
    End Function


#End Region


End Class
