Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Threading

Public Class adisFactoryCommandsX
    Inherits adis16000control

    ''' <summary>
    ''' VB runs field initializers after the base constructor, so Reg is already set when this pair
    ''' is built.
    ''' </summary>
    Dim keyPair As New RegDataU32(Reg("KEYCODE"), 10583) ' Create a register/value pair for the key code

    Public Sub New(ByRef Reg As RegMapClasses.RegMapCollection, ByRef dutCom As IDutInterface, ByRef cmdCollection As RegMapClasses.CommandCollection, ByRef BFspi As AdisApi.iSensorSpi, ByRef SDP As AdisApi.AdisBase)
        MyBase.New(Reg, dutCom, cmdCollection, BFspi, SDP)
    End Sub

    ''' <summary>
    ''' Compare register values with their defaults
    ''' </summary>
    ''' <param name="displayDefaultInfo">Indicates whether default info is to be displayed</param>
    ''' <returns>Returns the number of differences</returns>
    ''' <remarks></remarks>
    Function CheckDefaults(Optional ByVal displayDefaultInfo As Boolean = False) As Integer
        Dim ReadValue As UInt32
        Dim msgBoxText As New StringBuilder

        CheckDefaults = 0
        ' Unlock first so the reads below match what a later WriteDefaults would compare against.
        UnlockKeyCode()

        If displayDefaultInfo Then
            msgBoxText.AppendLine("REGISTER            EXPECTED   READ")
            msgBoxText.AppendLine()                 'Read each default
        End If
        For Each register As RegMapClasses.RegClass In Reg
            ' Registers with no default are neither read nor counted, and they are left out of the
            ' listing.
            If register.DefaultValue IsNot Nothing Then
                ReadValue = DUT.ReadUnsigned(register)
                If ReadValue <> register.DefaultValue Then
                    CheckDefaults += 1              'If it's different, add to the difference count

                End If
                ' Every register with a default is listed, not just the mismatches; the total is
                ' given at the end.
                If displayDefaultInfo Then          'Create the display message
                    msgBoxText.Append(register.Label.PadRight(32) & vbTab)    'Pad to allign text
                    ' X4 pads to at least four hex digits, so 16-bit values line up in the
                    ' listing.
                    msgBoxText.Append(Format(register.DefaultValue, "X4") & "     ")    'Output a space for mismatch char
                    msgBoxText.AppendLine(Format(ReadValue, "X4"))    'Output the read default
                End If
            End If
        Next
        If displayDefaultInfo Then              'Display the default state
            msgBoxText.AppendLine()
            msgBoxText.AppendLine(CheckDefaults.ToString & " mismatches.")
            MsgBox(msgBoxText.ToString)
        End If

    End Function

    ''' <summary>
    ''' Write defaults to all registers which have defined defaults
    ''' </summary>
    ''' <remarks></remarks>
    Sub WriteDefaults()
        Dim rd As New List(Of RegDataU32)

        ' The key pair goes first in the list so the unlock is written ahead of the protected
        ' defaults.
        rd.Add(keyPair)
        For Each register As RegMapClasses.RegClass In Reg
            If register.DefaultValue IsNot Nothing Then
                rd.Add(New RegDataU32(register, register.DefaultValue))
            End If
        Next

        DUT.WriteUnsigned(rd)   'Write all the defaults

    End Sub


    ''' <summary>
    ''' Enable write access to FLASH test bank
    ''' </summary>
    ''' <remarks>the 16300 uses a key code value to provide WRITE access to
    ''' many of the registers, with are normally read only</remarks>
    Sub UnlockKeyCode()

        DUT.WriteUnsigned(keyPair)   'Write the key code value

    End Sub

    ''' <summary>
    ''' Update serial number in FLASH
    ''' </summary>
    ''' <remarks></remarks>
    Sub UpdateSignature()

        UpdateFlash()                   'Restore flash content
        UpdateFlash()                   'Restore flash content (try again in case FLASH content is invalid)

        ' The checksum is run only after flash is restored, so the signature covers the restored
        ' contents.
        RunChecksum()                   'Recalculate the checksum
        Dim checksumValue As UInt32 = ReadChecksum()

        WriteSignature(checksumValue)   'Put the checksum value into the signature

        ' The signature is stored only after it has been written to the registers.
        UpdateFlash()                   'Store the data into FLASH
        UpdateFlash()                   'Store the data into FLASH (try again in case FLASH content is invalid)

    End Sub

    ''' <summary>
    ''' Calculate and update the checksum value
    ''' </summary>
    ''' <remarks></remarks>
    Sub RunChecksum()
        DUT.ReadUnsigned(Reg("STATUS"))       'Clear the checksum bit using a read (this would be a write to clear, but ReadToClear disables writes)
        DUT.WriteUnsigned(Reg("COMMAND"), &H4)   'set the checksum bit in the command register to run checksum
        ' Thread.Sleep takes milliseconds, so this waits 400 ms before the checksum is read.
        Thread.Sleep(400)                   'Delay for checksum to run (400ms minimum 16305/16365/362/364
    End Sub

    ''' <summary>
    ''' Read the checksum value
    ''' </summary>
    ''' <returns>Function output is the combined register value</returns>
    ''' <remarks></remarks>
    Function ReadChecksum() As UInt32

        UnlockKeyCode()     'Set the keycode 10583
        Dim checkRegs() As RegMapClasses.RegClass = _
        {Reg("CHCKSUM_UPR"), Reg("CHCKSUM_LWR")}
        Dim readValue() As UInt32 = _
        DUT.ReadUnsigned(checkRegs)  'Read the current checksum value
        ' Each half must fit in 16 bits or the halves overlap. For example, UPR 0x1234 and LWR
        ' 0xABCD give 0x1234ABCD.
        Return (readValue(0) << 16) Or readValue(1)

    End Function

    ''' <summary>
    ''' ENable the magnetometer function
    ''' </summary>
    ''' <remarks></remarks>
    Sub EnableMagnetometer()

        UnlockKeyCode()

        Delay(100)

        Dim readValue As UInt32 = DUT.ReadUnsigned(Reg("HDWR_CNFG"))
        ' Enable and disable differ only in 0x0500, and flash is rewritten only when the value
        ' changes.
        If readValue <> &H8521 Then 'We only want to turn it on if necessary
            DUT.WriteUnsigned(Reg("HDWR_CNFG"), &H8521)
            UpdateFlash()
            ' COMMAND 0x80 is sent only after the new configuration has been written to flash.
            DUT.WriteUnsigned(Reg("COMMAND"), &H80)
        End If

        Delay(120)

    End Sub

    ''' <summary>
    ''' Disable the magnetometer function
    ''' </summary>
    ''' <remarks></remarks>
    Sub DisableMagnetometer()

        UnlockKeyCode()

        Delay(100)

        Dim readValue As UInt32 = DUT.ReadUnsigned(Reg("HDWR_CNFG"))
        If readValue <> &H8021 Then  'We only want to turn it off if necessary
            DUT.WriteUnsigned(Reg("HDWR_CNFG"), &H8021)
            UpdateFlash()
            DUT.WriteUnsigned(Reg("COMMAND"), &H80)
        End If

        Delay(120)

    End Sub

    ''' <summary>
    ''' Enable the barometer function
    ''' </summary>
    ''' <remarks></remarks>
    Sub EnableBarometer()

        UnlockKeyCode()


        Delay(100)

        Dim readValue As UInt32 = DUT.ReadUnsigned(Reg("HDWR_CNFG"))
        ' This writes the same value as EnableMagnetometer, so enabling either one leaves
        ' HDWR_CNFG identical.
        If readValue <> &H8521 Then  'We only want to turn it on if necessary
            DUT.WriteUnsigned(Reg("HDWR_CNFG"), &H8521)
            UpdateFlash()
            DUT.WriteUnsigned(Reg("COMMAND"), &H80)
        End If

        Delay(120)


    End Sub

    ''' <summary>
    ''' Disable the barometer function
    ''' </summary>
    ''' <remarks></remarks>
    Sub DisableBarometer()

        UnlockKeyCode()         'Unlock access to registers for writing

        Delay(100)

        Dim readValue As UInt32 = DUT.ReadUnsigned(Reg("HDWR_CNFG"))
        If readValue <> &H8021 Then 'We only want to turn it off if necessary
            DUT.WriteUnsigned(Reg("HDWR_CNFG"), &H8021)
            UpdateFlash()
            DUT.WriteUnsigned(Reg("COMMAND"), &H80)
        End If

        Delay(120)


    End Sub

    ''' <summary>
    ''' Read the signature data
    ''' </summary>
    ''' <returns>A return value of the combined register values</returns>
    ''' <remarks></remarks>
    Function ReadSignature() As UInt32

        UnlockKeyCode()     'Set the keycode 10583
        Dim checkRegs() As RegMapClasses.RegClass = _
        {Reg("SIGNATURE_UPR"), Reg("SIGNATURE_LWR")}
        Dim readValue() As UInt32 = _
        DUT.ReadUnsigned(checkRegs)  'Read the current signature value
        Return (readValue(0) << 16) Or readValue(1)

    End Function
    ''' <summary>
    ''' Write the signature value
    ''' </summary>
    ''' <param name="signature">Value to write</param>
    ''' <remarks></remarks>
    Sub WriteSignature(ByVal signature As UInt32)
        ' This splits the value the same way ReadSignature joins it. For example, 0x1234ABCD puts
        ' 0x1234 in SIGNATURE_UPR and 0xABCD in SIGNATURE_LWR.
        Dim lower As UInt32 = signature >> 16
        Dim upper As UInt32 = signature And &HFFFF

        Dim rd As New List(Of RegDataU32)
        rd.Add(keyPair)
        rd.Add(New RegDataU32(Reg("SIGNATURE_UPR"), lower))
        rd.Add(New RegDataU32(Reg("SIGNATURE_LWR"), upper))
        DUT.WriteUnsigned(rd)

    End Sub

    ''' <summary>
    ''' Update the calibration date
    ''' </summary>
    ''' <param name="calDate">Calibration date in the form YYYYMMDD</param>
    ''' <remarks></remarks>
    Sub WriteCalDate(ByVal calDate As Integer)
        Dim rd As New List(Of RegDataU32)

        ' Integer division splits the input. For example, 12345678 gives Year 1234 and DayMonth
        ' 5678.
        Dim Year As Integer = calDate \ 10000 'Pull out the year
        Dim DayMonth As Integer = calDate Mod 10000   'The low portion is the day and month

        rd.Add(keyPair)
        rd.Add(New RegDataU32(Reg("DAY_MONTH"), dec2bcd(DayMonth)))
        rd.Add(New RegDataU32(Reg("YEAR"), dec2bcd(Year)))

        DUT.WriteUnsigned(rd)    'Write year and month/day

    End Sub

End Class
