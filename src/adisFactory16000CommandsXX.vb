' Runs factory-level register operations on a device under test through the inherited Dut
' interface and the Reg register map. The constructor builds keyPair once, pairing the KEYCODE
' register with a fixed value. Methods either write keyPair alone through UnlockKeyCode, or put it
' first in a batched write list so it goes out ahead of the other writes in that batch.
' CheckDefaults and WriteDefaults walk every register in Reg that has a DefaultValue, either
' comparing it with the device or writing it. Checksum and signature values are 32 bits split
' across upper and lower 16-bit registers, and UpdateSignature fixes the order of flash updates,
' checksum run, checksum read and signature write.
Imports AdisApi
' class contains functions that are specific to business/factory interfaces
' these interfaces are not used for system development
Public Class adisFactory16000CommandsXx
    Inherits adis16228control
    Dim keyPair As RegDataU32

    Public Sub New(ByRef Reg As RegMapClasses.RegMapCollection, ByRef dutCom As IDutInterface, ByRef cmdCollection As RegMapClasses.CommandCollection, ByRef BFspi As iSensorSpi, ByRef SDP As AdisBase, ByRef BackgroundWorker As System.ComponentModel.BackgroundWorker)
        MyBase.New(Reg, dutCom, cmdCollection, BFspi, SDP)
        ' keyPair is shared by every method below, so changing this value changes every unlock and
        ' every batched write.
        keyPair = New RegDataU32(Me.Reg!KEYCODE, &H2957)
    End Sub

    ''' <summary>
    ''' Returns the number of registers whose read value differs from DefaultValue, so zero means
    ''' all match. With displayDefaultInfo set, it also builds a table of expected and read values
    ''' and shows it in a message box.
    ''' </summary>
    Public Function CheckDefaults(Optional ByVal displayDefaultInfo As Boolean = False) As Integer
        Dim MsgString As System.Text.StringBuilder 'Stores warning message
        Dim ErrorCount As Integer = 0 'Counts number of errors

        MsgString = New System.Text.StringBuilder

        ' Writes the key code before any register is read, as ReadChecksum and ReadSignature also
        ' do.
        UnlockKeyCode()

        If displayDefaultInfo Then
            MsgString.AppendLine("REGISTER            EXPECTED   READ")
            MsgString.AppendLine()
        End If
        For Each regItem As RegMapClasses.RegClass In Reg
            ' test any registers that have a default value
            If regItem.DefaultValue IsNot Nothing Then
                Dim val As UInt32 = Dut.ReadUnsigned(regItem)
                If val <> regItem.DefaultValue Then
                    ErrorCount += 1
                End If
                If displayDefaultInfo Then
                    ' X4 pads to four hex digits, and wider values print in full, so columns stay
                    ' aligned only for 16-bit values.
                    MsgString.Append(regItem.Label.PadRight(32) & vbTab)
                    MsgString.Append(Format(regItem.DefaultValue, "X4") & "     ")
                    MsgString.AppendLine(Format(val, "X4"))
                End If
            End If
        Next
        If displayDefaultInfo Then
            MsgString.AppendLine()
            MsgString.AppendLine(ErrorCount.ToString & " mismatches.")
            MsgBox(MsgString.ToString)
        End If
        Return ErrorCount
    End Function
    Public Sub WriteDefaults()
        Dim wrList As New List(Of RegDataU32)
        ' The key pair goes in first so it precedes every default write within the single batched
        ' WriteUnsigned call.
        wrList.Add(keyPair)
        For Each regItem As RegMapClasses.RegClass In Reg
            ' test any registers that have a default value
            If regItem.DefaultValue IsNot Nothing Then
                wrList.Add(New RegDataU32(regItem, regItem.DefaultValue))
            End If
        Next
        Dut.WriteUnsigned(wrList)
    End Sub

    Public Sub UnlockKeyCode()
        Dut.WriteUnsigned(keyPair)
    End Sub
    ''' <summary>
    ''' The order is two flash updates, then a checksum run and read. The checksum becomes the
    ''' signature, followed by two more flash updates.
    ''' </summary>
    Public Sub UpdateSignature()

        UpdateFlash()
        UpdateFlash()
        RunChecksum()
        Dim signature As UInt32 = ReadChecksum()
        WriteSignature(signature)
        UpdateFlash()
        UpdateFlash()
    End Sub
    ''' <summary>
    ''' Reads STATUS before writing the command. It then blocks for 400 ms so that a caller such as
    ''' UpdateSignature reads the checksum only after this wait.
    ''' </summary>
    Public Sub RunChecksum()
        Dut.ReadUnsigned(Reg!STATUS)
        Dut.WriteUnsigned(Reg!COMMAND, &H4)
        System.Threading.Thread.Sleep(400)
    End Sub
    Public Function ReadChecksum() As UInt32
        Dim val() As UInt32
        Dim bitMap As RegMapClasses.RegClass()
        UnlockKeyCode()
        bitMap = New RegMapClasses.RegClass() {Reg!CHCKSUM_UPR, Reg!CHCKSUM_LWR}
        val = Dut.ReadUnsigned(bitMap)
        ' Joins the two 16-bit halves, for example upper 0x1234 and lower 0xABCD give 0x1234ABCD.
        ' The lower value must fit in 16 bits, or it overlaps the upper half.
        Return (val(0) << 16) Or val(1)
    End Function
    ''' <summary>
    ''' HDWR_CNFG is rewritten, flash updated and COMMAND written only when the current value
    ''' differs from the target. The 100 ms and 120 ms delays run either way.
    ''' </summary>
    Public Sub EnableMagnetometer()
        Dim regVal As UInt32
        UnlockKeyCode()
        Delay(100)
        regVal = Dut.ReadUnsigned(Reg!HDWR_CNFG)
        If regVal <> &H8521 Then
            Dut.WriteUnsigned(Reg!HDWR_CNFG, &H8521)
            UpdateFlash()
            Dut.WriteUnsigned(Reg!COMMAND, &H80)
        End If
        Delay(120)
    End Sub
    Public Sub DisableMagnetometer()
        Dim regVal As UInt32
        UnlockKeyCode()
        Delay(100)
        regVal = Dut.ReadUnsigned(Reg!HDWR_CNFG)
        If regVal <> &H8021 Then
            Dut.WriteUnsigned(Reg!HDWR_CNFG, &H8021)
            UpdateFlash()
            Dut.WriteUnsigned(Reg!COMMAND, &H80)
        End If
        Delay(120)
    End Sub
    Public Sub EnableBarometer()
        Dim regVal As UInt32
        UnlockKeyCode()
        Delay(100)
        regVal = Dut.ReadUnsigned(Reg!HDWR_CNFG)
        If regVal <> &H8521 Then
            Dut.WriteUnsigned(Reg!HDWR_CNFG, &H8521)
            UpdateFlash()
            Dut.WriteUnsigned(Reg!COMMAND, &H80)
        End If
        Delay(120)
    End Sub
    Public Sub DisableBarometer()
        Dim regVal As UInt32
        UnlockKeyCode()
        Delay(100)
        regVal = Dut.ReadUnsigned(Reg!HDWR_CNFG)
        If regVal <> &H8021 Then
            Dut.WriteUnsigned(Reg!HDWR_CNFG, &H8021)
            UpdateFlash()
            Dut.WriteUnsigned(Reg!COMMAND, &H80)
        End If
        Delay(120)
    End Sub

    Public Function ReadSignature() As UInt32
        Dim val() As UInt32
        Dim bitMap As RegMapClasses.RegClass()
        UnlockKeyCode()
        bitMap = New RegMapClasses.RegClass() {Reg!SIGNATURE_UPR, Reg!SIGNATURE_LWR}
        val = Dut.ReadUnsigned(bitMap)
        Return (val(0) << 16) Or val(1)
    End Function
    Public Sub WriteSignature(ByVal signature As UInt32)
        ' Splits the value into the two registers, for example 0x1234ABCD gives 0x1234 upper and
        ' 0xABCD lower, the reverse of ReadSignature.
        Dim UprVal As UInt32 = signature >> 16
        Dim LwrVal As UInt32 = signature And &HFFFFUI
        Dim wrList = New List(Of RegDataU32)

        wrList.Add(keyPair)
        wrList.Add(New RegDataU32(Reg!SIGNATURE_UPR, UprVal))
        wrList.Add(New RegDataU32(Reg!SIGNATURE_LWR, LwrVal))
        Dut.WriteUnsigned(wrList)
    End Sub
    Public Sub WriteCalDate(ByVal calDate As Integer)
        ' Integer division splits the decimal value at four digits, for example 1234567 gives 123
        ' for DAY_MONTH and 4567 for YEAR, before each part goes through dec2bcd.
        Dim Upr As Integer = calDate \ 10000
        Dim Lwr As Integer = calDate Mod 10000
        Dim wrList = New List(Of RegDataU32)
        wrList.Add(keyPair)
        wrList.Add(New RegDataU32(Reg!DAY_MONTH, dec2bcd(Upr)))
        wrList.Add(New RegDataU32(Reg!YEAR, dec2bcd(Lwr)))
        Dut.WriteUnsigned(wrList)
    End Sub
End Class
