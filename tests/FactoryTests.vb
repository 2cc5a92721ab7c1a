''' <summary>
''' The factory jobs of adisFactoryCommandsX (on adis16000control),
''' adisFactory16000CommandsX (on adis16227control) and adisFactory16000CommandsXx (on
''' adis16228control), called late-bound as the three share no interface.
''' </summary>
Public Class FactoryTests
    ''' <summary>
    ''' xUnit builds a new instance for each test case, so every case starts from its own Bench with
    ''' fresh register values.
    ''' </summary>
    Private ReadOnly b As New Bench

    Private Function Make(kind As String) As Object
        ' GAIN and OFFSET are the only registers given defaults, so they are the entries that
        ' CheckDefaults and WriteDefaults compare and write.
        b.AddRegs(0, "KEYCODE", "COMMAND", "COMMAND_16K", "STATUS", "HDWR_CNFG", "CHCKSUM_UPR", "CHCKSUM_LWR",
                  "SIGNATURE_UPR", "SIGNATURE_LWR", "DAY_MONTH", "YEAR")
        b.AddReg("GAIN", &H40).DefaultValue = &H1234
        b.AddReg("OFFSET", &H42).DefaultValue = 7
        Select Case kind
            ' The constructors take their arguments in different orders: the 16227 variant takes
            ' Sdp before BFspi, and the 16228 variant takes an extra trailing argument.
            Case "X" : Return New adisFactoryCommandsX(b.Reg, b.Dut, b.Commands, b.BFspi, b.Sdp)
            Case "16227X" : Return New adisFactory16000CommandsX(b.Reg, b.Dut, b.Commands, b.Sdp, b.BFspi)
            Case Else : Return New adisFactory16000CommandsXx(b.Reg, b.Dut, b.Commands, b.BFspi, b.Sdp, Nothing)
        End Select
    End Function

    <Theory, InlineData("X"), InlineData("16227X"), InlineData("16228Xx")>
    Public Sub DefaultsAreCheckedListedAndWritten(kind As String)
        Dim f = Make(kind)
        b.Word("GAIN") = &H1234
        ' Only GAIN matches its default, while OFFSET reads 0 against 7, so exactly one mismatch
        ' is counted, and the keycode register is unlocked as a side effect.
        Assert.Equal(1, CInt(f.CheckDefaults()))
        Assert.Equal(&H2957US, b.Word("KEYCODE"))
        Dim count As Integer
        ' Passing True also shows the report in a dialog, which Bench.Dialogs captures: each name
        ' is padded to 32 characters, followed by a tab and the expected and read values as four
        ' hex digits.
        Dim shown = Bench.Dialogs(Sub() count = f.CheckDefaults(True))
        Assert.Equal(1, count)
        Assert.Equal({"REGISTER            EXPECTED   READ", "", "GAIN".PadRight(32) & vbTab & "1234     1234",
                      "OFFSET".PadRight(32) & vbTab & "0007     0000", "", "1 mismatches.", ""},
                     Assert.Single(shown).Split({Environment.NewLine}, StringSplitOptions.None))

        ' The keycode is cleared first, so the assertion below proves that WriteDefaults unlocks
        ' it again.
        b.Word("KEYCODE") = 0
        f.WriteDefaults()
        Assert.Equal({&H2957US, &H1234US, 7US}, {b.Word("KEYCODE"), b.Word("GAIN"), b.Word("OFFSET")})
        Assert.Equal(0, CInt(f.CheckDefaults()))
    End Sub

    <Theory, InlineData("X", "COMMAND_16K"), InlineData("16227X", "COMMAND"), InlineData("16228Xx", "COMMAND")>
    Public Sub SignatureIsTheChecksumReadAfterTheFlashIsRestored(kind As String, flashReg As String)
        Dim f = Make(kind)
        b.Word("CHCKSUM_UPR") = &H1234 : b.Word("CHCKSUM_LWR") = &HABCD
        Dim took = Bench.Elapsed(Sub() f.RunChecksum())
        Assert.Equal(4US, b.Word("COMMAND"))
        Assert.True(took >= 400)
        b.Word("KEYCODE") = 0
        ' The upper word is shifted above the lower word: 0x1234 and 0xABCD give 0x1234ABCD.
        Assert.Equal(&H1234ABCDUI, CUInt(f.ReadChecksum()))
        Assert.Equal(&H2957US, b.Word("KEYCODE"))
        b.Word("KEYCODE") = 0
        f.WriteSignature(&HCAFEF00DUI)
        Assert.Equal({&HCAFEUS, &HF00DUS, &H2957US}, {b.Word("SIGNATURE_UPR"), b.Word("SIGNATURE_LWR"), b.Word("KEYCODE")})
        Assert.Equal(&HCAFEF00DUI, CUInt(f.ReadSignature()))
        b.Word("KEYCODE") = 0
        f.UnlockKeyCode()
        Assert.Equal(&H2957US, b.Word("KEYCODE"))

        ' The X variant flashes through COMMAND_16K and the others through COMMAND; resetting it
        ' shows that UpdateSignature copied the checksum and then wrote 8.
        b.Word(flashReg) = 0
        f.UpdateSignature()
        Assert.Equal({&H1234US, &HABCDUS, 8US}, {b.Word("SIGNATURE_UPR"), b.Word("SIGNATURE_LWR"), b.Word(flashReg)})
    End Sub

    <Theory, InlineData("X"), InlineData("16227X"), InlineData("16228Xx")>
    Public Sub FeaturesRewriteTheConfigurationOnlyWhenItChanges(kind As String)
        Dim f = Make(kind)
        b.Word("HDWR_CNFG") = &H8021
        Dim took = Bench.Elapsed(Sub() f.EnableMagnetometer())
        Assert.Equal({&H8521US, &H80US}, {b.Word("HDWR_CNFG"), b.Word("COMMAND")})
        ' Each configuration change is followed by the 0x80 command and waits of at least 1200 and
        ' 220.
        Assert.True(took >= 1200 + 220)
        b.Word("COMMAND") = 0
        Dim before = b.Link.Transfers
        f.EnableBarometer()
        ' Enabling a feature that the configuration already has costs just three link transfers,
        ' with no rewrite.
        Assert.Equal(before + 3, b.Link.Transfers)
        f.DisableBarometer()
        Assert.Equal({&H8021US, &H80US}, {b.Word("HDWR_CNFG"), b.Word("COMMAND")})
        before = b.Link.Transfers
        f.DisableMagnetometer()
        Assert.Equal(before + 3, b.Link.Transfers)
    End Sub

    <Theory, InlineData("X", 20261215), InlineData("16227X", 12152026), InlineData("16228Xx", 12152026)>
    Public Sub CalibrationDateIsSplitIntoBcdWords(kind As String, calDate As Integer)
        Dim f = Make(kind)
        ' The X variant takes yyyymmdd and the others take mmddyyyy, but all store the same BCD
        ' words and return mmddyyyy.
        f.WriteCalDate(calDate)
        Assert.Equal({&H1215US, &H2026US, &H2957US}, {b.Word("DAY_MONTH"), b.Word("YEAR"), b.Word("KEYCODE")})
        Assert.Equal(12152026, CInt(f.GetCalDate()))
    End Sub
End Class
