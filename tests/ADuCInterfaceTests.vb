''' <summary>
''' The register layer on the device stand-in.
''' </summary>
Public Class ADuCInterfaceTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with a fresh Bench, link and
    ''' register map.
    ''' </summary>
    Private ReadOnly b As New Bench

    <Fact>
    Public Sub StartSelectsTheDeviceAndResetClearsIt()
        Dim selections As New List(Of UInteger)
        ' Records each selection call, showing that Start and Reset each select device 2 once.
        b.Dut.SelectionRoutine = Sub(s) selections.Add(s)
        b.Dut.Selection = 2
        b.Link.Word(&H10) = &H1234
        b.Dut.Start()
        ' Reset empties the link, so the preloaded word reads 0 again, and it takes at least 500
        ' ms.
        Dim took = Bench.Elapsed(Sub() b.Dut.Reset())
        Assert.Equal({2UI, 2UI}, selections)
        Assert.Equal(0US, b.Link.Word(&H10))
        Assert.True(took >= 500)
    End Sub

    <Fact>
    Public Sub EveryAccessSelectsTheDeviceFirst()
        Dim r = b.AddReg("R", &H10)
        Dim log As New List(Of String)
        ' Logs each selection with the transfer count at that moment, showing that each call
        ' selects once, before its own transfers.
        b.Dut.SelectionRoutine = Sub(s) log.Add(s & "@" & b.Link.Transfers)
        b.Dut.Selection = 5
        b.Dut.ReadUnsigned(r)
        b.Dut.WriteUnsigned(r, 7)
        b.Dut.ReadScaledValue(r)
        b.Dut.ReadUnsigned(r, 2UI, 2UI)
        b.Dut.WriteByte(r, 0, 1)
        ' The counts trace the calls. An unsigned read takes 1 transfer, a word write 2 (one per
        ' byte) and a scaled read 1. A read of 2 captures by 2 buffers takes 4, so the byte write
        ' starts at 8.
        Assert.Equal({"5@0", "5@1", "5@3", "5@4", "5@8"}, log)
    End Sub

    <Fact>
    Public Sub UnsignedReadsFoldTheWordsOfEachSize()
        Dim word = b.AddReg("WORD", &H10)
        Dim low = b.AddReg("LOW", &H12) : low.NumBytes = 1
        Dim high = b.AddReg("HIGH", &H13) : high.NumBytes = 1
        Dim long4 = b.AddReg("LONG", &H20) : long4.NumBytes = 4
        Dim signed = b.AddReg("SIGNED", &H30) : signed.IsTwosComp = True : signed.ReadLen = 12
        Dim emb = b.AddReg("EMB", &H40, page:=&H50) : emb.IsEmbedded = True
        b.Link.Word(&H40) = &H1234
        b.Link.Word(&H10) = &HBEEF
        b.Link.Word(&H12) = &HA55A
        b.Link.Word(&H20) = &H5678 : b.Link.Word(&H22) = &H1234
        b.Link.Word(&H30) = &HFFFE
        ' One-byte registers take their byte from the shared word &HA55A: &H12 gets the low &H5A
        ' and &H13 the high &HA5. The four-byte register joins &H5678 (low word) and &H1234 (high
        ' word).
        Assert.Equal({&HBEEFUI, &H5AUI, &HA5UI, &H12345678UI}, b.Dut.ReadUnsigned({word, low, high, long4}))
        Assert.Equal({&HBEEFUI, &HBEEFUI, &HBEEFUI}, b.Dut.ReadUnsigned(word, 3UI))
        Assert.Equal({&H1234UI, &HBEEFUI}, b.Dut.ReadUnsigned({emb, word}))
        Assert.Equal(&H5AUS, b.Dut.ReadRegByte(low))
        Assert.Equal(&HA5US, b.Dut.ReadRegByte(high))
        Assert.Equal(&HBEEFUS, b.Dut.ReadRegData(word))
        ' ReadRegDataArray returns raw words, so LOW yields the whole &HA55A, once per capture.
        Assert.Equal({&HBEEFUS, &HA55AUS, &HBEEFUS, &HA55AUS}, b.Dut.ReadRegDataArray({word, low}, 2))
        ' ReadLen 12 masks &HFFFE to &HFFE, which as 12-bit two's complement is -2.
        Assert.Equal(-2L, b.Dut.ReadRegWord(signed))
        Assert.Equal(-2.0, b.Dut.ReadRegDataAverage(signed, 4))
        ' Averaging zero samples gives 0.0.
        Assert.Equal(0.0, b.Dut.ReadRegDataAverage(signed, 0))
    End Sub

    <Fact>
    Public Sub UnreadableRegisterOrMixedPagesAreRefusedBeforeAnyTransfer()
        Dim ok = b.AddReg("OK", &H10)
        Dim unreadable = b.AddReg("WO", &H12) : unreadable.ReadFlag = False
        Dim other = b.AddReg("OTHER", &H14, page:=1)
        Assert.Throws(Of Exception)(Sub() b.Dut.ReadUnsigned({ok, unreadable}))
        Assert.Throws(Of ArgumentException)(Sub() b.Dut.ReadRegDataArray({ok, other}))
        Assert.Throws(Of ArgumentException)(Sub() b.Dut.ReadUnsigned({ok, other}, 1UI, 1UI))
        ' Each call is checked before any bus traffic: an unreadable register throws Exception,
        ' mixed pages throw ArgumentException, and the link sees no transfer.
        Assert.Equal(0, b.Link.Transfers)
    End Sub

    <Fact>
    Public Sub ScaledReadsSignScaleAndOffsetTheWords()
        Dim signed = b.AddReg("SIGNED", &H10) : signed.IsTwosComp = True : signed.ReadLen = 12 : signed.Scale = 0.5 : signed.Offset = 1
        Dim plain = b.AddReg("PLAIN", &H12) : plain.ReadLen = 12 : plain.Scale = 0.5 : plain.Offset = 1
        Dim real = b.AddReg("REAL", &H20) : real.NumBytes = 4 : real.ReadLen = 32 : real.IsFloat = True : real.Scale = 2
        b.Link.Word(&H10) = &HFFFE
        b.Link.Word(&H12) = &HFFFE
        b.Link.Word(&H20) = 0 : b.Link.Word(&H22) = &H3FC0
        ' For signed, -2 * 0.5 - 1 = -2.0, and for plain, 4094 * 0.5 - 1 = 2046.0. For real, the
        ' words fold, low word first, into a float that gives 3.0 when multiplied by Scale 2.
        Assert.Equal({-2.0, 2046.0, 3.0}, b.Dut.ReadScaledValue({signed, plain, real}))
        Assert.Equal(-2.0, b.Dut.ReadRegValue(signed))
        Assert.Equal(-2.0, b.Dut.ReadRegValue(signed, 4UI))
        Assert.Equal({2046.0, 2046.0}, b.Dut.ScaleRegData({plain}, {&HFFEUI, &HFFEUI}))
    End Sub

    <Fact>
    Public Sub ScaledWritesUndoTheScaling()
        Dim signed = b.AddReg("SIGNED", &H10) : signed.IsTwosComp = True : signed.ReadLen = 12 : signed.Scale = 0.5 : signed.Offset = 1
        Dim plain = b.AddReg("PLAIN", &H12) : plain.Scale = 0.5 : plain.Offset = 1
        Dim real = b.AddReg("REAL", &H20) : real.NumBytes = 4 : real.ReadLen = 32 : real.IsFloat = True : real.Scale = 2
        ' Unscaling inverts the read: (-2.0 + 1) / 0.5 = -2, stored as 12-bit &HFFE.
        Assert.Equal(&HFFEUI, b.Dut.UnscaleRegData(signed, -2.0))
        b.Dut.WriteScaledValue(signed, -2.0)
        Assert.Equal(&HFFEUS, b.Link.Word(&H10))
        b.Dut.WriteScaledValue(real, 3.0)
        Assert.Equal({0US, &H3FC0US}, {b.Link.Word(&H20), b.Link.Word(&H22)})
        Assert.Equal(3.0, b.Dut.ReadScaledValue(real))
        b.Dut.WriteScaledValue({signed, plain}, {1.0, 3.0})
        ' (1 + 1) / 0.5 = 4 and (3 + 1) / 0.5 = 8.
        Assert.Equal({4US, 8US}, {b.Link.Word(&H10), b.Link.Word(&H12)})
        CType(b.Dut, IDutInterface).WriteScaledValue({New RegDataDbl(plain, 0.0)})
        Assert.Equal(2US, b.Link.Word(&H12))
        b.Dut.WriteRegValue(signed, -3.0)
        ' (-3 + 1) / 0.5 = -4, which is &HFFC in 12 bits.
        Assert.Equal(&HFFCUS, b.Link.Word(&H10))
        Assert.Throws(Of Exception)(Sub() b.Dut.WriteScaledValue({signed, plain}, {1.0}))
    End Sub

    <Fact>
    Public Sub IntegerWritesEncodeAndClampToTheReadLength()
        Dim s16 = b.AddReg("S16", &H10) : s16.IsTwosComp = True
        Dim u12 = b.AddReg("U12", &H12) : u12.ReadLen = 12
        b.Dut.WriteInteger(s16, -3)
        Assert.Equal(&HFFFDUS, b.Link.Word(&H10))
        b.Dut.WriteInteger({s16, u12}, {5, 4097})
        ' WriteInteger wraps instead of clamping: 4097 is &H1001, and its low 12 bits give 1.
        Assert.Equal({5US, 1US}, {b.Link.Word(&H10), b.Link.Word(&H12)})
        b.Dut.WriteInteger({New RegDataI32(s16, -1)})
        Assert.Equal(&HFFFFUS, b.Link.Word(&H10))
        b.Dut.WriteClampedInteger(s16, 40000)
        Assert.Equal(&H7FFFUS, b.Link.Word(&H10))
        b.Dut.WriteClampedInteger({s16, u12}, {-40000, 5000})
        ' Clamping uses each register's range: for signed 16-bit, -40000 becomes &H8000, and for
        ' unsigned 12-bit, 5000 becomes &HFFF.
        Assert.Equal({&H8000US, &HFFFUS}, {b.Link.Word(&H10), b.Link.Word(&H12)})
        b.Dut.WriteClampedInteger({New RegDataI32(u12, -5)})
        Assert.Equal(0US, b.Link.Word(&H12))
        b.Dut.WriteRegWord(s16, 32768)
        ' WriteRegWord clamps as well: 32768 is above the signed 16-bit top and becomes &H7FFF.
        Assert.Equal(&H7FFFUS, b.Link.Word(&H10))
        b.Dut.WriteRegWord(s16, -32769)
        Assert.Equal(&H8000US, b.Link.Word(&H10))
    End Sub

    <Fact>
    Public Sub BadWritesAreRefusedBeforeAnythingIsSent()
        Dim word = b.AddReg("WORD", &H10)
        Dim readOnlyReg = b.AddReg("RO", &H12) : readOnlyReg.WriteFlag = False
        Dim oddWord = b.AddReg("ODD", &H15)
        Dim emb = b.AddReg("EMB", &H40, page:=&H50) : emb.IsEmbedded = True
        Assert.Throws(Of Exception)(Sub() b.Dut.WriteUnsigned(readOnlyReg, 1))
        Assert.Throws(Of Exception)(Sub() b.Dut.WriteUnsigned({word, readOnlyReg}, {1UI, 2UI}))
        Assert.Throws(Of Exception)(Sub() b.Dut.WriteByte(readOnlyReg, 0, 1))
        ' A byte write into an embedded register throws NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Sub() b.Dut.WriteByte(emb, 0, 1))
        ' A two-byte register at an odd address (&H15) is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() b.Dut.WriteUnsigned(oddWord, 1))
        Assert.Throws(Of ArgumentException)(Sub() b.Dut.WriteUnsigned({word}, {1UI, 2UI}))
        Assert.Throws(Of ArgumentException)(Sub() b.Dut.WriteInteger({word}, {1, 2}))
        Assert.Throws(Of ArgumentException)(Sub() b.Dut.WriteClampedInteger({word}, {1, 2}))
        ' Empty lists are accepted and send nothing, so the transfer count stays 0 for the whole
        ' test.
        b.Dut.WriteUnsigned(New RegClass() {}, New UInteger() {})
        Assert.Equal(0, b.Link.Transfers)
    End Sub

    <Fact>
    Public Sub UnsignedAndByteWritesGoLowByteFirst()
        Dim word = b.AddReg("WORD", &H10)
        Dim high = b.AddReg("HIGH", &H13) : high.NumBytes = 1
        Dim long4 = b.AddReg("LONG", &H20) : long4.NumBytes = 4
        Dim emb = b.AddReg("EMB", &H40, page:=&H50) : emb.IsEmbedded = True : emb.AuxAddress = &H1FF
        b.Dut.WriteUnsigned(word, &H1234)
        b.Dut.WriteUnsigned({long4, high}, {&H12345678UI, &HABUI})
        CType(b.Dut, IDutInterface).WriteUnsigned(New RegDataU32(word, &H4321))
        ' The RegDataU32 write of &H4321 overwrites the earlier &H1234. The four-byte value splits
        ' into &H5678 at &H20 and &H1234 at &H22, and the one-byte &HAB at odd &H13 becomes the
        ' high byte of &H12.
        Assert.Equal({&H4321US, &HAB00US, &H5678US, &H1234US}, {b.Link.Word(&H10), b.Link.Word(&H12), b.Link.Word(&H20), b.Link.Word(&H22)})
        b.Dut.WriteByte(word, 1, &H77)
        b.Dut.WriteRegByte(word, &H199)
        ' WriteByte with index 1 sets the high byte to &H77, and WriteRegByte keeps only the low 8
        ' bits of &H199, giving &H7799.
        Assert.Equal(&H7799US, b.Link.Word(&H10))
        b.Dut.WriteRegByte(&H30UI, &H1FFUI)
        b.Dut.WriteRegByte(New UInteger() {&H31, &H32}, New UInteger() {&H11, &H22})
        Assert.Equal({&H11FFUS, &H22US}, {b.Link.Word(&H30), b.Link.Word(&H32)})
        b.Dut.WriteRegWord(emb, &H1234)
        ' With AuxAddress &H1FF, writing the embedded register puts the data word at Address and
        ' leaves &H200 in the pointer word at Page.
        Assert.Equal({&H1234US, &H200US}, {b.Link.Word(&H40), b.Link.Word(&H50)})
        b.Dut.WriteUnsigned(emb, &HBEEF)
        ' A later unsigned write to the embedded register changes only the low byte of &H40, to
        ' &HBE, leaving &H12BE.
        Assert.Equal({&H12BEUS, &H200US}, {b.Link.Word(&H40), b.Link.Word(&H50)})
    End Sub

    <Fact>
    Public Sub CommandsWriteTheirValueUnderTheMask()
        Dim ctrl = b.AddReg("CTRL", &H10)
        b.Link.Word(&H10) = &HF0
        b.Dut.WriteCommand(ctrl, New CommandClass With {.RegLabel = "CTRL", .Mask = &HF, .Value = 5})
        Assert.Equal(&HF5US, b.Link.Word(&H10))
        Dim long4 = b.AddReg("LONG", &H20) : long4.NumBytes = 4
        b.Link.Word(&H20) = &HCCDD : b.Link.Word(&H22) = &HAABB
        b.Dut.WriteCommand(long4, New CommandClass With {.RegLabel = "LONG", .Mask = &HFF00, .Value = &H1200})
        ' Only the masked bits of the low word change, so &HCCDD becomes &H12DD and the high word
        ' &HAABB stays.
        Assert.Equal({&H12DDUS, &HAABBUS}, {b.Link.Word(&H20), b.Link.Word(&H22)})
        Dim before = b.Link.Transfers
        ' Given the map, WriteCommand finds CTRL by its label, uses two transfers and then waits
        ' the command's 60 ms Delay.
        Dim took = Bench.Elapsed(Sub() b.Dut.WriteCommand(b.Reg, New CommandClass With {.RegLabel = "CTRL", .Mask = &HFFFF, .Value = 8, .Delay = 60}))
        Assert.Equal(8US, b.Link.Word(&H10))
        Assert.Equal(before + 2, b.Link.Transfers)
        Assert.True(took >= 60)
    End Sub

    <Fact>
    Public Sub BufferedAndStreamedReadsComeCaptureByCapture()
        Dim x = b.AddReg("X", &H10) : x.IsTwosComp = True
        Dim t = b.AddReg("T", &H20) : t.NumBytes = 4
        b.Link.Word(&H10) = &HFFFF
        b.Link.Word(&H20) = 2 : b.Link.Word(&H22) = 1
        ' One capture per buffer over two buffers gives the pair twice, and T folds 2 and 1 into
        ' &H10002.
        Assert.Equal({&HFFFFUI, &H10002UI, &HFFFFUI, &H10002UI}, b.Dut.ReadUnsigned({x, t}, 1UI, 2UI))
        Assert.Equal({-1.0, -1.0, -1.0}, b.Dut.ReadScaledValue(x, 3UI, 1UI))
        b.Dut.StartStream({x, t}, 2UI)
        ' A stream packet holds raw words, three per capture (one for X, two for T), for each of
        ' the two captures asked.
        Assert.Equal({&HFFFFUS, 2US, 1US, &HFFFFUS, 2US, 1US}, b.Dut.GetStreamDataPacketU16())
        b.Dut.StopStream()
        Dim dut As IDutInterface = b.Dut
        Assert.Equal({&HFFFFUI, &H10002UI}, dut.ConvertReadDataToU32({x, t}, {&HFFFFUS, 2US, 1US}))
        ' Two words can't fill X and T, which need three, so the call throws.
        Assert.Throws(Of Exception)(Sub() dut.ConvertReadDataToU32({x, t}, {1US, 2US}))
    End Sub

    <Fact>
    Public Sub LegacyConstructionDrivesTheLinkItIsGiven()
        Dim link As New Spi
        link.Word(&H56) = 16228
        Dim board As New AdisBase
        Dim pin As New gpioBit(board.NewGpio(SdpConnector.ConA), 1)
#Disable Warning BC40000
        Dim dut As New ADuCInterface(link, pin, New RegMapCollection)
#Enable Warning BC40000
        Assert.Equal(16228UI, dut.ReadUnsigned(New RegClass With {.Address = &H56}))
    End Sub
End Class
